' Lays out dancer target positions on a floor canvas: formations stored in a database are drawn as
' rotated marker images, and labels dragged or clicked with the mouse edit frame 269 of ExFrames.
' Choosing a group fills the formation list, and choosing a formation shows the markers through
' WShowFrms and places them with WShowFormation and WSetImage, whose Tag strings WSnap later reads
' back. WDown, WMove and WUp share TObject, the grab offset and WMoved: a click without movement
' rotates a target through DcrClick, and a drag stores a new position. Both also update the
' opposite partner at index + DcNum/2. HexMode -1 selects the square floor (5000 units); any other
' value selects the hex floor (7000 units, four extra markers).
Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media


Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Set whenever a target's position or facing in frame 269 is edited here.
    ''' </summary>
    Dim WChanged As Boolean
    ''' <summary>
    ''' Offset of the mouse inside the grabbed label at button-down, subtracted during the drag so
    ''' the label does not jump to the cursor.
    ''' </summary>
    Dim TINLeft As Double, TINTop As Double
    ''' <summary>
    ''' Label being dragged; set in WDown and cleared in WUp after its position is stored.
    ''' </summary>
    Dim TObject As Label
    Dim CallEditor As CallEditorWindow


    Public Sub WShowFrms(Show As Boolean, img As Integer)

        'can be used for showing or hiding the formation figures
        Dim SrcD As Image = ImgMan0

        ' Errors are skipped line by line, so a missing image leaves the remaining markers still
        ' processed.
        On Error Resume Next

        ' img 1 or 2 picks one of the two alternative pictures; any other value keeps ImgMan0.
        Select Case img
            Case 1
                SrcD = ImgManM
            Case 2
                SrcD = ImgManF
        End Select

        Select Case Show
            Case False
                Frm1.Visibility = Visibility.Hidden
                Frm2.Visibility = Visibility.Hidden
                Frm3.Visibility = Visibility.Hidden
                Frm4.Visibility = Visibility.Hidden
                Frm5.Visibility = Visibility.Hidden
                Frm6.Visibility = Visibility.Hidden
                Frm7.Visibility = Visibility.Hidden
                Frm8.Visibility = Visibility.Hidden
                Frm9.Visibility = Visibility.Hidden
                Frm10.Visibility = Visibility.Hidden
                Frm11.Visibility = Visibility.Hidden
                Frm12.Visibility = Visibility.Hidden

            Case True

                Frm1.Visibility = Visibility.Visible
                Frm1.Source = SrcD.Source
                ' Clearing the Tag marks the marker as not yet placed; WSetImage later writes its
                ' coordinates here for WSnap.
                Frm1.Tag = ""

                Frm2.Visibility = Visibility.Visible
                Frm2.Source = SrcD.Source
                Frm2.Tag = ""

                Frm3.Visibility = Visibility.Visible
                Frm3.Source = SrcD.Source
                Frm3.Tag = ""

                Frm4.Visibility = Visibility.Visible
                Frm4.Source = SrcD.Source
                Frm4.Tag = ""

                Frm5.Visibility = Visibility.Visible
                Frm5.Source = SrcD.Source
                Frm5.Tag = ""

                Frm6.Visibility = Visibility.Visible
                Frm6.Source = SrcD.Source
                Frm6.Tag = ""

                Frm7.Visibility = Visibility.Visible
                Frm7.Source = SrcD.Source
                Frm7.Tag = ""

                Frm8.Visibility = Visibility.Visible
                Frm8.Source = SrcD.Source
                Frm8.Tag = ""

                ' Markers 9 to 12 exist only on the hex floor. Their Tags are not cleared here.
                If HexMode > -1 Then

                    Frm9.Visibility = Visibility.Visible
                    Frm9.Source = SrcD.Source

                    Frm10.Visibility = Visibility.Visible
                    Frm10.Source = SrcD.Source

                    Frm11.Visibility = Visibility.Visible
                    Frm11.Source = SrcD.Source

                    Frm12.Visibility = Visibility.Visible
                    Frm12.Source = SrcD.Source

                End If

        End Select

    End Sub

    Private Sub WComGroup_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles WComGroup.SelectionChanged

        'select a group of formations
        Dim oDa As OleDbDataAdapter
        Dim ds As New DataSet
        Dim v, n As Integer
        Dim Command As String

        On Error Resume Next

        ' Immune makes WComForm_SelectionChanged ignore the selection events raised while the list
        ' is cleared.
        Immune = True
        WComForm.Items.Clear()
        Immune = False
        ' Index 0 is treated as "no group", so the formation list is left empty.
        If WComGroup.SelectedIndex = 0 Then Exit Sub

        'get a list of forms in this group
        v = CType(WComGroup.Items(WComGroup.SelectedIndex), ListItem).ListItemID
        Select Case HexMode
            Case -1
                ' Square and hex formations live in separate tables with the same
                ' FormID/Name/FGroup/Index columns.
                Command = "SELECT FormID, Name FROM Formations WHERE FGroup = " & v & " ORDER BY Index ASC;"
            Case Else
                Command = "SELECT FormID, Name FROM HexForms WHERE FGroup = " & v & " ORDER BY Index ASC;"
        End Select
        oDa = New OleDbDataAdapter(Command, Connection)
        oDa.Fill(ds, "Forms")
        For n = 0 To ds.Tables("Forms").Rows.Count - 1
            v = CInt(ds.Tables("Forms").Rows(n).Item(0))
            WComForm.Items.Add(New ListItem(v, "", ds.Tables("Forms").Rows(n).Item(1).ToString)) 'retrieve form ID's
        Next n

        ' Selecting the first entry raises WComForm_SelectionChanged, which draws that formation
        ' straight away.
        WComForm.SelectedIndex = 0

    End Sub

    Private Sub WComForm_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles WComForm.SelectionChanged

        'select a formation
        Dim v As Integer

        On Error Resume Next

        ' Index -1 occurs while the list is empty or being cleared.
        If Immune = True Or WComForm.SelectedIndex = -1 Then Exit Sub
        v = CType(WComForm.Items(WComForm.SelectedIndex), ListItem).ListItemID
        WComForm.Tag = CStr(v)

        'show it and its rotations on screen
        WChkTarget.IsChecked = True
        WShowFrms(True, 0)
        ' ID 0 reads the formation from the list, and Flip -1 takes the flip state from WChkFlip.
        WShowFormation(0, -1)

    End Sub

    ''' <summary>
    ''' ID 0 means "use the WComForm selection". Flip -3, -2 and -1 read the flip check box of the
    ''' call editor, ChkCMFlip or WChkFlip; any other value is converted with CBool, so nonzero
    ''' means flipped.
    ''' </summary>
    Public Sub WShowFormation(ID As Integer, Flip As Integer)

        'show positions for targets in selected formation
        Dim oDa As OleDbDataAdapter, ds As New DataSet
        Dim F As Integer, b As Boolean = True, xa As Integer, ya As Integer, v As Integer
        Dim X, bVal As Integer, ValString As String, Command As String = ""

        ' Resume Next in the handler means a bad column or value skips only that statement and the
        ' loop continues.
        On Error GoTo WEx

        If ID = 0 Then
            F = CType(WComForm.Items(WComForm.SelectedIndex), ListItem).ListItemID
        Else
            F = ID
        End If

        ' Formation ID 0 hides every marker instead of drawing.
        If F = 0 Then WShowFrms(False, 0) : Exit Sub

        Select Case Flip
            Case -3
                b = CallEditor.ChkCEFlip.IsChecked
            Case -2
                b = ChkCMFlip.IsChecked
            Case -1
                b = WChkFlip.IsChecked
            Case Else
                b = CBool(Flip)
        End Select

        Select Case HexMode
            Case -1
                ' v is the floor size in units, used to mirror coordinates when flipping.
                v = 5000
                Command = "SELECT * FROM Formations WHERE FormID = " & F & ";"
            Case Else
                v = 7000
                Command = "SELECT * FROM HexForms WHERE FormID = " & F & ";"
        End Select

        oDa = New OleDb.OleDbDataAdapter(Command, Connection)
        oDa.Fill(ds, "Forms")

        ' Column X of the row holds dancer X as a 10-character string: x in chars 1-4, y in chars
        ' 5-8, facing 0-31 in chars 9-10.
        For X = 1 To DcNum

            ValString = ds.Tables("Forms").Rows(0).Item(X).ToString
            bVal = CInt(Mid(ValString, 9, 2))
            Select Case b
                Case False
                    xa = CInt(Mid(ValString, 1, 4)) : ya = CInt(Mid(ValString, 5, 4))
                Case True
                    ' Flipping turns the layout a quarter: x takes y, y becomes v-600-x, and
                    ' facing advances 8 of 32 steps. Example on the square floor: "1200080030"
                    ' gives xa=800, ya=5000-600-1200=3200, bVal=38-32=6.
                    xa = CInt(Mid(ValString, 5, 4)) : ya = v - 600 - CInt(Mid(ValString, 1, 4)) : bVal += 8
                    If bVal > 31 Then bVal -= 32
            End Select
            WSetImage(X, xa, ya, bVal)

        Next X

        Exit Sub

WEx:    Resume Next

    End Sub

    Private Sub WSetImage(ind As Integer, left As Integer, top As Integer, ort As Integer)
        ' set an image
        Dim A As Double, B As Image, C As Double, S As Integer, R As Integer

        On Error Resume Next

        Select Case HexMode
            Case -1
                S = 45
                ' C converts floor units to canvas pixels, so it scales with both FlowRate and the
                ' window Scale.
                C = FlowRate / 4900 * Scale
            Case Else
                S = 38
                C = FlowRate / 7000 * Scale
        End Select

        ' Facing is in 32 steps per turn, so 8 steps gives -90 degrees; the minus sign reverses
        ' WPF's clockwise angle direction.
        A = (ort) / 32 * -360
        B = CType(Numbers.FindName("Frm" & ind), Image)
        B.Width = S * Scale : B.Height = S * Scale
        ' Rotation centre is the middle of the square image, so both coordinates use Width.
        B.RenderTransform = New RotateTransform(A, B.Width * 0.5, B.Width * 0.5)

        ' Floor coordinates are shifted by 300 units before scaling. The image is then centred on
        ' that point, with small extra offsets of 2 and 5 units.
        R = CInt((left + 300) * C)
        Canvas.SetLeft(B, R - B.ActualWidth / 2 - 2 * C)
        R = CInt((top + 300) * C)
        Canvas.SetTop(B, R - B.ActualHeight / 2 - 5 * C)
        ' Stores the unscaled coordinates as 8 digits, e.g. left 800, top 3200 gives "08003200";
        ' WSnap parses this fixed layout.
        B.Tag = Format(left, "0000") & Format(top, "0000")

    End Sub

    Private Sub DcrClick(ByVal id As Integer, turn As Integer)

        Dim zid As Integer, zVal As Integer

        On Error Resume Next

        ' Index 2 of ExFrames holds facing in 32 steps. Each click turns by 2 steps, wrapping
        ' within 0-31, e.g. 30 + 2 gives 32, which wraps to 0.
        zVal = ExFrames(269, id, 2)
        zVal += 2 * turn
        If zVal > 31 Then zVal -= 32
        If zVal < 0 Then zVal += 32
        ExFrames(269, id, 2) = zVal
        ' The partner is the dancer half the set away, wrapping past DcNum. With DcNum 8, dancer 3
        ' pairs with 7 and dancer 6 with 2.
        zid = id + CInt(Int(DcNum / 2))
        If zid > DcNum Then zid -= DcNum
        ' The partner faces the opposite way, 16 steps (half a turn) from the clicked dancer.
        zVal += 16
        If zVal > 31 Then zVal -= 32
        ExFrames(269, zid, 2) = zVal
        WChanged = True

        'redraw graphics
        CStep = 269
        ' CStep and CallLen tell DrawSquare to redraw only frame 269.
        CallLen = 1
        DrawSquare()

    End Sub

    Private Sub WDown(sender As Object, e As MouseButtonEventArgs)
        'start moving with mouse
        On Error Resume Next
        ' Dragging and clicking targets is only active in creation mode 13.
        If CrtMode <> 13 Then Exit Sub
        ' WMoved distinguishes a plain click (rotate) from a drag (move) when the button is
        ' released.
        WMoved = False

        If e.LeftButton = MouseButtonState.Pressed Then
            ' Track the label.
            TObject = CType(sender, Label)
            TINLeft = e.GetPosition(TObject).X
            TINTop = e.GetPosition(TObject).Y
        End If

    End Sub

    Private Sub WMove(sender As Object, e As MouseEventArgs)
        'move label
        On Error Resume Next
        If CrtMode <> 13 Then Exit Sub
        ' Any mouse movement over a label counts as moving, even with no button held.
        WMoved = True

        ' See if this is in a drag.
        If e.LeftButton = MouseButtonState.Pressed Then
            ' Find the mouse position relative to the Canvas.
            Dim X As Double = e.GetPosition(Numbers).X
            Dim Y As Double = e.GetPosition(Numbers).Y

            ' Move the dragged object.
            Canvas.SetLeft(TObject, X - TINLeft)
            Canvas.SetTop(TObject, Y - TINTop)

            WChanged = True
        End If

    End Sub
    Private Sub WUp(sender As Object, e As MouseButtonEventArgs)

        Dim WHeight As Integer, PosScale As Double, C2 As Integer
        Dim Lft As Double, Top As Double, MLeft As Double, MTop As Double
        Dim T2 As Integer
        Dim TLb As Label

        On Error Resume Next
        If CrtMode <> 13 Then Exit Sub

        ' A right click turns the dancer back one step pair, and a left click with no movement
        ' turns it forward; only a release after movement falls through to storing a position.
        If e.ChangedButton = MouseButton.Right Then
            TLb = CType(sender, Label)
            DcrClick(CInt(TLb.Tag.ToString), -1)
            Exit Sub
        ElseIf e.ChangedButton = MouseButton.Left Then
            If WMoved = False Then
                TLb = CType(sender, Label)
                DcrClick(CInt(TLb.Tag.ToString), 1)
                Exit Sub
            End If
        End If

        Select Case HexMode
            Case -1
                WHeight = 5000
                PosScale = FlowRate / 4900 * Scale
            Case Else
                WHeight = 7000
                PosScale = FlowRate / 7000 * Scale
        End Select

        WMoved = False
        Lft = e.GetPosition(Numbers).X
        Top = e.GetPosition(Numbers).Y
        ' No grabbed label (the drag did not start with WDown) means there is no position to
        ' store.
        If TObject Is Nothing Then Exit Sub
        T2 = CInt(TObject.Tag.ToString)
        MLeft = Lft - TINLeft
        MTop = Top - TINTop
        ' Canvas pixels are converted back to floor units with the same scale WSetImage uses.
        ExFrames(269, T2, 0) = CInt(MLeft / PosScale)
        ExFrames(269, T2, 1) = CInt(MTop / PosScale)
        ' Without a snap the position is rounded to the nearest 100 units, e.g. 1249 gives 12.49,
        ' which rounds to 12 and then 1200.
        If WSnap(T2) = False Then
            ExFrames(269, T2, 0) = CInt(ExFrames(269, T2, 0) / 100) * 100
            ExFrames(269, T2, 1) = CInt(ExFrames(269, T2, 1) / 100) * 100
        End If

        'mirror target
        C2 = T2 + CInt(Int(DcNum / 2))
        If C2 > DcNum Then C2 -= DcNum
        ' The partner is placed point-mirrored through the floor centre, e.g. square floor
        ' 1200,800 gives 3200,3600.
        ExFrames(269, C2, 0) = WHeight - 600 - ExFrames(269, T2, 0)
        ExFrames(269, C2, 1) = WHeight - 600 - ExFrames(269, T2, 1)

        'release target
        TObject = Nothing
        WChanged = True

        'redraw graphics
        CStep = 269
        DrawSquare()
        ' The checkers view is refreshed only when it is switched on.
        If Checkers = True Then WriteCheckers()

    End Sub

    Private Function WSnap(id As Integer) As Boolean
        Dim X, y, I As Integer
        Dim Dx(12), Dy(12) As Integer
        On Error Resume Next

        'checks if target is near a position and snaps it to it.
        'get positions of forms
        If Frm1.Visibility = Visibility.Hidden Then Return False

        ' Each marker's Tag holds its unscaled coordinates as set by WSetImage; a Tag that is
        ' still empty fails conversion and leaves that entry at 0.
        Dx(1) = CInt(Mid(Frm1.Tag.ToString, 1, 4)) : Dy(1) = CInt(Mid(Frm1.Tag.ToString, 5, 4))
        Dx(2) = CInt(Mid(Frm2.Tag.ToString, 1, 4)) : Dy(2) = CInt(Mid(Frm2.Tag.ToString, 5, 4))
        Dx(3) = CInt(Mid(Frm3.Tag.ToString, 1, 4)) : Dy(3) = CInt(Mid(Frm3.Tag.ToString, 5, 4))
        Dx(4) = CInt(Mid(Frm4.Tag.ToString, 1, 4)) : Dy(4) = CInt(Mid(Frm4.Tag.ToString, 5, 4))
        Dx(5) = CInt(Mid(Frm5.Tag.ToString, 1, 4)) : Dy(5) = CInt(Mid(Frm5.Tag.ToString, 5, 4))
        Dx(6) = CInt(Mid(Frm6.Tag.ToString, 1, 4)) : Dy(6) = CInt(Mid(Frm6.Tag.ToString, 5, 4))
        Dx(7) = CInt(Mid(Frm7.Tag.ToString, 1, 4)) : Dy(7) = CInt(Mid(Frm7.Tag.ToString, 5, 4))
        Dx(8) = CInt(Mid(Frm8.Tag.ToString, 1, 4)) : Dy(8) = CInt(Mid(Frm8.Tag.ToString, 5, 4))
        If HexMode > -1 Then
            Dx(9) = CInt(Mid(Frm9.Tag.ToString, 1, 4)) : Dy(9) = CInt(Mid(Frm9.Tag.ToString, 5, 4))
            Dx(10) = CInt(Mid(Frm10.Tag.ToString, 1, 4)) : Dy(10) = CInt(Mid(Frm10.Tag.ToString, 5, 4))
            Dx(11) = CInt(Mid(Frm11.Tag.ToString, 1, 4)) : Dy(11) = CInt(Mid(Frm11.Tag.ToString, 5, 4))
            Dx(12) = CInt(Mid(Frm12.Tag.ToString, 1, 4)) : Dy(12) = CInt(Mid(Frm12.Tag.ToString, 5, 4))
        End If

        'check distance
        X = ExFrames(269, id, 0) : y = ExFrames(269, id, 1)
        ' Markers are checked in index order and the first one within 200 units horizontally and
        ' 149 vertically wins.
        For I = 1 To DcNum

            If Math.Abs(X - Dx(I)) < 201 Then
                If Math.Abs(y - Dy(I)) < 150 Then

                    ExFrames(269, id, 0) = Dx(I)
                    ExFrames(269, id, 1) = Dy(I)
                    ' A snapped target is redrawn here, so WUp skips its own rounding for it.
                    CStep = 269 : DrawSquare()
                    Return True
                End If
            End If
        Next
        Return False

    End Function

    Private Sub WForm(sender As Object, e As MouseButtonEventArgs)
        'check dancer position and assign person there
        Dim W As Integer, E2 As Integer, Side As Integer, LBr As Integer
        Dim Tim2 As String = "", Img2 As Image
        Dim LbAs As Label

        On Error Resume Next

        ' Assigning dancers to markers only works while the call editor is open.
        If EditorLoaded = False Then Exit Sub
        Img2 = CType(sender, Image)
        ' The first LbDcr label whose border is not the Transparent brush is taken as the selected
        ' dancer, and only that one is assigned.
        For W = 1 To 4

            E2 = W
            LbAs = CType(CallEditor.GrdFraction.FindName("LbDcr" & CStr(E2)), Label)
            If LbAs.BorderBrush Is Brushes.Transparent = False Then

                ' Side is the single digit after "Frm" in the clicked marker's name. Markers 1-4
                ' pair with the marker 4 higher and 5-8 with the one 4 lower, e.g. Frm6 gives pair
                ' "26".
                Side = CInt(Mid(Img2.Name, 4, 1))
                If Side < 5 Then
                    LBr = 4 : Tim2 = CStr(Side) & CStr(Side + 4)
                Else
                    LBr = -4 : Tim2 = CStr(Side - 4) & CStr(Side)
                End If
                Img2.Tag = CStr(E2)
                Dim iDrag2 As Image = CType(GrdMain.FindName("ImgMan" & CStr(E2)), Image)
                ' The clicked marker takes the selected dancer's picture; Img2 then switches to
                ' the paired marker, which is tagged as dancer E2 + 4.
                Img2.Source = iDrag2.Source : Img2 = CType(GrdMain.FindName("Frm" & CStr(Side + LBr)), Image)

                Img2.Tag = CStr(E2 + 4)
                LbAs = CType(CallEditor.GrdFraction.FindName("LbAssign" & CStr(E2)), Label)
                LbAs.Tag = Tim2
                ' The assignment label shows the pair as "2 & 6" and keeps the raw two digits in
                ' its Tag.
                LbAs.Content = Mid(Tim2, 1, 1) & " & " & Mid(Tim2, 2, 1)
                VBeep(4)
                Exit For

            End If
        Next W

    End Sub

End Class
