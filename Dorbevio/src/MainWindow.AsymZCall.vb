' Runs a move ("call") for two formations at once, one on the Z side and one on the M side, and
' handles the clicks on the plane labels that choose which side receives calls. ZCall looks up the
' move for each side's form in the Moves table through Connection and fills the ExDancer and
' ExFrames buffers from the shapes' VTag, VLeft and VTop values. It then records end forms and
' flips, writes the result back into the shapes and starts playback with ExStart. In split mode
' with YZMCheck ticked, a call needs two ZCall invocations: the first stores the Z-side result in
' the CM* fields, and the second merges it with the M side. YZLabClick sets ZMode and ZPlane,
' which later decide how ZCall runs.
Imports System.Printing.PrintQueue
Imports System.Printing
Imports System.Printing.Interop
Imports System.Windows.Xps
Imports System.Windows.Xps.XpsDocumentWriter
Imports System.Windows.Xps.Serialization
Imports System.Windows.Xps.Packaging
Imports SharpGL.OpenGL
Imports SharpGL
Imports SharpGL.Version
Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading


Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Returns True when the call was played, or when it was stored as the first half of a pair.
    ''' Returns False when the move has no row for the current form, when GetCall yields 0, when the
    ''' pair's planes differ, or when any statement raises an error. MoveID holds the call index in
    ''' its thousands and a form number below that. For example, 12345 gives call 12 and form 345.
    ''' </summary>
    Function ZCall(ByVal MoveID As Integer) As Boolean
        Dim PairPass As Integer = 0
        Dim PLane As Integer = 0
        Dim SquareView As Boolean = False
        Dim ZSide As Integer = 0
        Dim MvID As Integer = 0
        Dim ZLen As Integer = 0
        Dim Dat = ""
        Dim ZPass(8) As Boolean
        Dim CName = ""
        Dim ZDancer(8) As Integer
        ' Scratch copy of up to 273 frames per dancer, each with x, y and facing. A call longer
        ' than this fails through the error handler.
        Dim ZFrames(272, 8, 2) As Integer
        Dim ds As New DataSet
        Dim Cnt As Integer
        Dim V As Integer
        ' Any failing statement ends the call, which then reports failure.
        On Error GoTo S
        Dim OldZMode As Integer = ZMode
        ' In split mode with pairing ticked, CMCall tells the passes apart. When it is 0, this is
        ' the first call of a pair: it is run on the Z side only and stored. Otherwise the Z-side
        ' frames saved by the first call are taken back from ExFrames before they are cleared.
        If ZMode = CallMode.CSpl And YZMCheck.IsChecked Then
            Select Case CMCall
                Case 0
                    CMCall = MoveID
                    CMPLane = 0
                    Cnt = Int(MoveID / 1000)
                    CName = CallArray(Cnt).FullName
                    PairPass = 1
                    ZMode = CallMode.ZRot
                Case Else
                    For D = 1 To 8
                        V = ZPos(D)
                        If V > 0 Then
                            ZDancer(D) = ExDancer(V)
                            For L = 0 To CMLen(0)
                                ZFrames(L, D, 0) = ExFrames(L, V, 0)
                                ZFrames(L, D, 1) = ExFrames(L, V, 1)
                                ZFrames(L, D, 2) = ExFrames(L, V, 2)
                            Next L
                        End If
                    Next D
                    PairPass = 2
                    ZMode = CallMode.MRot
            End Select
        End If
        ' Dat is prepared only when the move is not being loaded and RMode is not positive. It is
        ' then written to the routine further down. On the second pairing pass ZMode is set to 4
        ' just for the ZSetMod call.
        If MLoad = False And RMode <= 0 Then
            Select Case PairPass
                Case 0
                    Dat = ZSetMod()
                Case 1
                    ' No Action
                Case 2
                    ZMode = 4
                    Dat = ZSetMod()
                    ZMode = CallMode.MRot
            End Select
        End If
        ' The loop runs once, except in split mode. There the first pass computes the Z side, and
        ' Continue While repeats the loop with SquareView set so that the M side is computed too.
        While True
            Select Case ZMode
                Case CallMode.ZRot
                    ZSide = 1
                Case CallMode.MRot
                    ZSide = 2
                Case CallMode.CSpl
                    Select Case SquareView
                        Case False
                            ZSide = 1
                        Case True
                            ZSide = 2
                    End Select
            End Select
            Select Case ZSide
                Case 1
                    ' The move ID keeps the call's thousands and swaps in this side's form. For
                    ' example, MoveID 12345 with ZForm 7 gives MvID 12007.
                    MvID = Int(MoveID / 1000) * 1000 + ZForm
                    LastZMove = MvID
                Case 2
                    MvID = Int(MoveID / 1000) * 1000 + MForm
                    LastMove = MvID
            End Select
            Dim Cmd = "SELECT * FROM Moves WHERE MvID = ?;"
            Dim da As New OleDbDataAdapter(Cmd, Connection)
            da.SelectCommand.Parameters.AddWithValue("@MvID", MvID)
            da.Fill(ds, "Moves")
            ' Column 3 of the first matching row is the prefix passed to GetCall. If there is no
            ' row, Rows(0) raises an error, and the call returns False through the handler.
            Dim Pfx = ds.Tables("Moves").Rows(0).Item(3).ToString
            ds.Clear()
            Select Case ZSide
                Case 1
                    ' The first three characters of the prefix must equal the form of the side
                    ' being executed. Otherwise the move does not apply and the call fails.
                    If CInt(Mid(Pfx, 1, 3)) <> ZForm Then
                        Return False
                    End If
                Case 2
                    If CInt(Mid(Pfx, 1, 3)) <> MForm Then
                        Return False
                    End If
            End Select
            Exec = 0
            Select Case SquareView
                Case False
                    ZActives(False)
                Case True
                    ' On the second split pass the actives are switched only when the two sides
                    ' are in different forms.
                    If MForm <> ZForm Then
                        ZActives(True)
                    End If
            End Select
            ExClear()
            For I As Integer = 1 To 8
                ZPass(I) = False
                ShAct(I) = 0
            Next I
            ' For each slot D, finds the shape that this side places at D and loads its frame 0.
            ' Characters 1 to 2 of its VTag give the dancer and characters 3 to 4 give the facing.
            ' ShAct records which shape owns the slot.
            For D = 1 To 8
                V = 0
                Select Case ZSide
                    Case 1
                        For S = 1 To 8
                            If ZPos(S) = D Then
                                V = ZGetVTag(ZShell(S))
                                Exit For
                            End If
                        Next S
                    Case 2
                        For S = 1 To 8
                            If MPos(S) = D Then
                                V = ZGetVTag(MShell(S))
                                Exit For
                            End If
                        Next S
                End Select
                If V > 0 Then
                    ExDancer(D) = Mid(VTag(V), 1, 2)
                    ExFrames(0, D, 0) = VLeft(V)
                    ExFrames(0, D, 1) = VTop(V)
                    Dim DFacing As Integer = Mid(VTag(V), 3, 2)
                    ExFrames(0, D, 2) = DFacing
                    ShAct(D) = V
                    ' Also writes a half-turn copy into the opposite slot D±4, turning the facing
                    ' by 16 of 32 steps and the position through 4400. For example, slot 6 maps to
                    ' slot 2, left 1000 becomes 3400, and facing 20 becomes 4. A later iteration
                    ' of this loop can overwrite these values.
                    DFacing += 16
                    If DFacing > 31 Then DFacing -= 32
                    Dim OppD As Integer = D + 4
                    If OppD > 8 Then OppD -= 8
                    ExFrames(0, OppD, 0) = 4400 - VLeft(V)
                    ExFrames(0, OppD, 1) = 4400 - VTop(V)
                    ExFrames(0, OppD, 2) = DFacing
                End If
            Next D
            ' GetCall fills ExFrames and CallLen for this side. Its result divided by 10 is used
            ' below as the end form.
            Dim Code = GetCall(Pfx, MvID)
            If Code = 0 Then
                VBeep(1)
                Return False
            End If
            If SquareView = False Then LastZCode = LastCode

            If MLoad = True And PairPass = 0 Then
                ' Do nothing
            Else
                ' ZPlneCheck receives 0 for the Z side and 1 for the M side.
                PLane = ZPlneCheck(ZSide - 1)
                Select Case PairPass
                    Case 0
                        If PLane <> 0 Then
                        End If
                    ' On the first pairing pass the Z result is only stored: its plane, length,
                    ' end form and flip. The label shows the call's name, and the calls for the M
                    ' form are listed. ZMode is briefly set to MRot for that listing and then
                    ' restored, and nothing is played.
                    Case 1
                        CMPLane = PLane
                        CMLen(0) = CallLen
                        CMEnd = Int(Code / 10)
                        CMFlip = ZFlip + PLane
                        ZModeLabel.Content = CName
                        ZModeLabel.Background = Brushes.Lavender
                        ZMode = CallMode.MRot
                        ListCalls(MForm)
                        ZMode = OldZMode
                        CallBlock = False
                        Return True
                    Case 2
                        ' On the second pass both halves must land on the same plane, and then
                        ' ZMode 0 merges them. With a different plane, the pair is dropped and the
                        ' call fails.
                        Select Case PLane
                            Case CMPLane
                                ZMode = 0
                            Case Else
                                ZMode = OldZMode
                                CMPLane = 0
                                CMCall = 0
                                ZModeLabel.Content = ""
                                ZModeLabel.Background = Brushes.Lavender
                                VBeep(1)
                                Return False
                        End Select
                End Select
            End If
            Select Case ZMode
                ' Merge of a pair. The M side comes from this run's ExFrames, placed by MPos. The
                ' Z side comes from the stored end form and flip, and its frames are already in
                ' ZFrames from the start of the call. CallLen is raised to the longer of the two
                ' lengths.
                Case 0
                    If CallLen < CMLen(0) Then CallLen = CMLen(0)
                    For D = 1 To 8
                        V = MPos(D)
                        If V > 0 Then
                            ZDancer(D) = ExDancer(V)
                            For L = 0 To CallLen
                                ZFrames(L, D, 0) = ExFrames(L, V, 0)
                                ZFrames(L, D, 1) = ExFrames(L, V, 1)
                                ZFrames(L, D, 2) = ExFrames(L, V, 2)
                            Next L
                        End If
                    Next D
                    MEnd = Int(Code / 10)
                    MFlip += PLane
                    ZEnd = CMEnd
                    ZFlip = CMFlip
                    ZMode = CallMode.CSpl
                    IsLoad = True
                    YZMCheck.IsChecked = False
                    IsLoad = False
                Case CallMode.ZRot
                    ZEnd = Int(Code / 10)
                    ZFlip += PLane
                    ' Slots with no shape on the executed side are filled with the other side's
                    ' dancers, one per shape. ZPass marks a shape once it has been used. Such
                    ' dancers hold their current position and facing on every frame.
                    For D = 1 To 8
                        If ShAct(D) = 0 Then
                            For S = 1 To 8
                                If MPos(S) > 0 And Not ZPass(S) Then
                                    ExDancer(D) = Mid(VTag(S), 1, 2)
                                    For L = 0 To CallLen
                                        ExFrames(L, D, 0) = VLeft(S)
                                        ExFrames(L, D, 1) = VTop(S)
                                        ExFrames(L, D, 2) = Mid(VTag(S), 3, 2)
                                    Next L
                                    ZPass(S) = True
                                    Exit For
                                End If
                            Next S
                        End If
                    Next D
                Case CallMode.MRot
                    MEnd = Int(Code / 10)
                    MFlip += PLane
                    For D = 1 To 8
                        If ShAct(D) = 0 Then
                            For S = 1 To 8
                                If ZPos(S) > 0 And Not ZPass(S) Then
                                    ExDancer(D) = Mid(VTag(S), 1, 2)
                                    For L = 0 To CallLen
                                        ExFrames(L, D, 0) = VLeft(S)
                                        ExFrames(L, D, 1) = VTop(S)
                                        ExFrames(L, D, 2) = Mid(VTag(S), 3, 2)
                                    Next L
                                    ZPass(S) = True
                                    Exit For
                                End If
                            Next S
                        End If
                    Next D
                Case CallMode.CSpl
                    ' First split pass. Keeps the Z-side frames and length, then repeats the loop
                    ' for the M side.
                    Select Case SquareView
                        Case False
                            ZLen = CallLen
                            For D = 1 To 8
                                V = ZPos(D)
                                If V > 0 Then
                                    ZDancer(D) = ExDancer(V)
                                    For L = 0 To CallLen
                                        ZFrames(L, D, 0) = ExFrames(L, V, 0)
                                        ZFrames(L, D, 1) = ExFrames(L, V, 1)
                                        ZFrames(L, D, 2) = ExFrames(L, V, 2)
                                    Next L
                                End If
                            Next D
                            ZEnd = Int(Code / 10)
                            ZFlip += PLane
                            SquareView = True
                            Continue While
                        Case True
                            ' Second split pass. The M side is copied over the Z side wherever
                            ' MPos places a shape, and CallLen becomes the longer of the two
                            ' lengths.
                            If CallLen < ZLen Then CallLen = ZLen
                            For D = 1 To 8
                                V = MPos(D)
                                If V > 0 Then
                                    ZDancer(D) = ExDancer(V)
                                    For L = 0 To CallLen
                                        ZFrames(L, D, 0) = ExFrames(L, V, 0)
                                        ZFrames(L, D, 1) = ExFrames(L, V, 1)
                                        ZFrames(L, D, 2) = ExFrames(L, V, 2)
                                    Next L
                                End If
                            Next D
                            MEnd = Int(Code / 10)
                            MFlip += PLane
                    End Select
            End Select
            Exit While
        End While
        ' In split mode the combined frames replace ExFrames. A frame with x equal to 0 takes the
        ' previous frame's values, so a dancer whose side has the shorter call holds its last
        ' pose. For example, with Z lasting 10 frames and M lasting 16, Z dancers keep frame 10
        ' through frame 16.
        If ZMode = CallMode.CSpl Then
            For L = 1 To 8
                ExDancer(L) = ZDancer(L)
                For D = 0 To CallLen
                    ExFrames(D, L, 0) = ZFrames(D, L, 0)
                    ExFrames(D, L, 1) = ZFrames(D, L, 1)
                    ExFrames(D, L, 2) = ZFrames(D, L, 2)
                Next D
            Next L
            For L = 1 To CallLen
                For D = 1 To 8
                    If ExFrames(L, D, 0) = 0 Then
                        ExFrames(L, D, 0) = ExFrames(L - 1, D, 0)
                        ExFrames(L, D, 1) = ExFrames(L - 1, D, 1)
                        ExFrames(L, D, 2) = ExFrames(L - 1, D, 2)
                    End If
                Next D
            Next L
        End If
        ' Flips are kept in 0 to 3 by one subtraction of 4.
        If ZFlip > 3 Then ZFlip -= 4
        If MFlip > 3 Then MFlip -= 4
        If MLoad = False Then
            Cnt = Int(MoveID / 1000)
            ' Ret is the form part of MoveID, used to pick the beats for that form group.
            Dim Ret As Integer = MoveID - Cnt * 1000
            ' A merged paired call is named from ShortName, and every other call from FullName.
            If ZMode = CallMode.CSpl And CMCall > 0 Then
                CrtName = CallArray(Cnt).ShortName
            Else
                CrtName = CallArray(Cnt).FullName
            End If
            Dim CrtM = CallArray(Cnt).Beats
            CrtBeats = GetBeatsByForm(CrtM, Ret, GetFGroup(Ret, False))
            ' The routine is not written while loading, while MRun is set, or when RMode is 1.
            If MLoad = True Or MRun = True Or RMode = 1 Then
            Else
                WriteRoutine(MvID, Dat)
            End If
        End If
        ' Stores each slot's final frame back into the shapes. In modes 1 and 2 only slots with an
        ' owning shape are written, to that shape. Otherwise slot D goes to shape D, and the tag
        ' packs the dancer number times 100 plus the final facing.
        For D = 1 To 8
            Select Case ZMode
                Case 1 To 2
                    V = ShAct(D)
                    If V = 0 Then Continue For
                Case Else
                    V = D
            End Select
            VLeft(V) = ExFrames(CallLen, D, 0)
            VTop(V) = ExFrames(CallLen, D, 1)
            VTag(V) = ExDancer(D) * 100 + ExFrames(CallLen, D, 2)
        Next D
        CMCall = 0
        ZModeLabel.Content = ""
        ZModeLabel.Background = Brushes.Lavender
        ' The playback state is reset and ExStart begins animating the frames built above.
        CStep = 0
        Exec = 4
        ExStart()
        Return True
S:
        Return False
    End Function

    ''' <summary>
    ''' Shared mouse handler for the plane images. The single or double click count chooses the
    ''' YZLabClick mode.
    ''' </summary>
    Private Sub ZLabels(sender As Object, e As MouseButtonEventArgs)
        On Error Resume Next
        Dim Img As Image = sender
        ' The plane index is the last character of the image name, e.g. "ZPlaneImage3" gives 3
        ' and "YZLab6" gives 6. A double click is passed on as mode 2.
        Dim ind As Integer = Right(Img.Name, 1)
        If e.ClickCount = 2 Then
            YZLabClick(ind, 2)
        Else
            YZLabClick(ind, 1)
        End If
    End Sub

    ''' <summary>
    ''' Mode 0 asks YZLabClick to finish the current asymmetric setup.
    ''' </summary>
    Private Sub YZLab0_Click(sender As Object, e As RoutedEventArgs) Handles YZLab0.Click
        On Error Resume Next
        YZLabClick(0, 0)
    End Sub

    ''' <summary>
    ''' Mode 0 tries to end the setup, mode 1 selects a plane or switches the active side, and mode
    ''' 2 enters split mode. Any error is skipped by Resume Next, so later steps still run.
    ''' </summary>
    Private Sub YZLabClick(ind As Integer, Mode As Integer)
        On Error GoTo S
        CallBlock = False
        Select Case Mode
            Case 0
                ' Nothing happens when all four plane images are visible, since no plane has been
                ' chosen. Otherwise ZTransform is tried first and ZEndForm second, and the beep
                ' sounds only when both return False.
                If ZPlaneImage1.Visibility = Visibility.Visible And ZPlaneImage2.Visibility = Visibility.Visible Then
                    If ZPlaneImage3.Visibility = Visibility.Visible And ZPlaneImage4.Visibility = Visibility.Visible Then
                    Else
                        If ZTransform() = True Then
                            LastPlne = 0
                        Else
                            If ZEndForm() Then
                                LastPlne = 0
                            Else
                                VBeep(1)
                            End If
                        End If
                    End If
                Else
                    If ZTransform() = True Then
                        LastPlne = 0
                    Else
                        If ZEndForm() Then
                            LastPlne = 0
                        Else
                            VBeep(1)
                        End If
                    End If
                End If
            Case 1
                MarkAsActive(False)
                ' Clicking one of the plane images 1 to 4 other than the current plane restores
                ' all four images and drops to mode 0. The new plane is then selected below.
                If ind < 5 And ZMode > 0 Then
                    If ind <> ZPlane Then
                        ZPlaneImage1.Visibility = Visibility.Visible
                        ZPlaneImage2.Visibility = Visibility.Visible
                        ZPlaneImage3.Visibility = Visibility.Visible
                        ZPlaneImage4.Visibility = Visibility.Visible
                        ZMode = 0
                    End If
                End If
                Select Case ZMode
                    ' Selecting a plane hides its image, and later clicks use that hidden image to
                    ' recognise the chosen plane. The Z side becomes active first.
                    Case 0
                        ZMode = CallMode.ZRot
                        ZPlane = ind
                        ZPlaneImage1.Visibility = Visibility.Visible
                        ZPlaneImage2.Visibility = Visibility.Visible
                        ZPlaneImage3.Visibility = Visibility.Visible
                        ZPlaneImage4.Visibility = Visibility.Visible
                        Dim Lab1 As Image = GrdAsym.FindName("ZPlaneImage" & ind)
                        Lab1.Visibility = Visibility.Hidden
                        ZFormLabel.Background = GetColor(2)
                        MFormLabel.Background = Brushes.Lavender
                        ZClick(ZPlane)
                        ZShells(ZPlane)
                    Case Else
                        ' Further clicks move between the two sides: Z goes to M, and M or split
                        ' goes to Z. Pairing and its label are reset.
                        Select Case ZMode
                            Case CallMode.ZRot
                                ZMode = CallMode.MRot
                                MFormLabel.Background = GetColor(2)
                                ZFormLabel.Background = Brushes.Lavender
                            Case CallMode.MRot, CallMode.CSpl
                                ZMode = CallMode.ZRot
                                ZFormLabel.Background = GetColor(2)
                                MFormLabel.Background = Brushes.Lavender
                        End Select
                        ' The ZClick argument combines mode and plane. For example, ZMode 2 and
                        ' ind 3 give 2×4+3−8 = 3.
                        ZClick((ZMode * 4) + ind - 8)
                        ZSetLabs()
                        ZModeLabel.Visibility = Visibility.Hidden
                        ZModeLabel.Content = ""
                        YZMCheck.Visibility = Visibility.Hidden
                        YZMCheck.IsChecked = False
                        CMCall = 0
                End Select
            Case 2
                ' A double click acts only on the label paired with the current plane, whose index
                ' is the plane plus 4. For example, plane 2 pairs with label 6.
                If ZPlane <> ind - 4 Then Exit Sub
                Select Case ZMode
                    Case 1 To 4
                        ' Split mode makes both sides active. It shows the pairing checkbox and
                        ' lists the calls for SquForm.
                        ZMode = CallMode.CSpl
                        YZMCheck.Visibility = Visibility.Visible
                        If YZMCheck.IsChecked = True Then
                            ZModeLabel.Visibility = Visibility.Visible
                        Else
                            ZModeLabel.Visibility = Visibility.Hidden
                        End If
                        ZFormLabel.Background = GetColor(2)
                        MFormLabel.Background = GetColor(2)
                        ZClick((ZMode * 4) + ind - 8)
                        YBlock = True
                        YOpen(6)
                        YRegLab.Content = ""
                        ListCalls(SquForm)
                End Select
        End Select
        ' While a mode is active the list is cleared, with IsLoad raised during the clear.
        If ZMode > 0 Then
            IsLoad = True
            YList.Items.Clear()
            IsLoad = False
        End If
        Exit Sub
S:
        Resume Next
    End Sub

End Class
