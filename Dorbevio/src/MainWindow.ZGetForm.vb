' Works out which stored formation, and in which of four quarter-turn orientations, the shells on
' one side (or both, in mode 3) currently form, then opens the matching follow-up panel and call
' list. When a side's end formation equals the other side's current one, GetFormation is tried
' first with EndForm set. ZReset follows on success; otherwise the saved piece positions, flip and
' mode are restored. Matching reads the end formation's row from the Formations table through the
' shared OleDb Connection and compares its eight slot entries with the shells' VLeft, VTop and
' VTag values. It then records slot positions, formation, flip, arrangement and label for the
' side.
Imports SharpGL
Imports SharpGL.SceneGraph
Imports SharpGL.SceneGraph.Assets
Imports SharpGL.WPF
Imports System
Imports System.Media
Imports System.Data
Imports System.Data.OleDb
Imports System.IO.StringReader
Partial Public Class MainWindow
    Inherits System.Windows.Window

    Sub ZGetForm()

        Dim ZVL(8) As Integer, ZVT(8) As Integer, ZVTh(8) As Integer, SideEnd As Integer, ZFlp As Integer, ZMd0 As Integer
        Dim sh(8) As String, cc As Integer, sCT As String, SecondPass As Boolean
        Dim x As Integer, y As Integer, d1 As OleDbDataAdapter, zz As String, cv As Integer, sq As Integer, zt As Integer
        Dim FVShell(8) As Integer, FVPiece(8) As Integer, bFormf(8) As Integer, bp(8) As Integer, zp As Integer
        Dim FormX As Integer, Str1$ = "", Fstr$

        On Error GoTo ErrHan

        Exec = 0

        ' A pending CMPLane request replaces all matching: it is cleared, ZMode becomes 3 and
        ' ZShells(ZPlane) takes over.
        If CMPLane > 0 Then
            CMPLane = 0
            ZMode = 3
            ZShells(ZPlane)
            Exit Sub
        End If

        ' The matching below writes ShapeIds and MirrID only when ZMode is not 3, so clearing is
        ' limited to these modes.
        If ZMode = 1 Or ZMode = 2 Then
            For x = 1 To 8
                ShapeIds(x) = 0
                MirrID(x) = 0
            Next
        End If

        ' The GetFormation shortcut is attempted only when this side's end formation is the
        ' formation already on the other side (for mode CSpl, when both end formations agree);
        ' otherwise matching starts directly at LXX.
        Select Case ZMode
            Case CallMode.ZRot
                If ZEnd <> MForm Then GoTo LXX
            Case CallMode.MRot
                If MEnd <> ZForm Then GoTo LXX
            Case CallMode.CSpl
                If ZEnd <> MEnd Then GoTo LXX
        End Select

        ' Piece positions, Flipped and ZMode are copied so they can be put back if GetFormation
        ' returns False.
        For x = 1 To 8
            ZVL(x) = VLeft(x)
            ZVT(x) = VTop(x)
            ZVTh(x) = VTag(x)
        Next
        ZFlp = Flipped
        ZMd0 = ZMode

        Select Case ZMode
            Case CallMode.ZRot, CallMode.CSpl
                SideEnd = ZEnd
            Case CallMode.MRot
                SideEnd = MEnd
        End Select

        ' GetFormation runs with this side's flip, ZMode 0 and EndForm set; a True result ends the
        ' routine through ZReset.
        Flipped = ZFlip
        SetFasrLabs("F")
        ZMode = 0
        ' For example, SideEnd 42 gives an EndForm of 1042.
        EndForm = SideEnd + 1000
        If GetFormation() Then
            ZReset()
            Exit Sub
        End If
        Flipped = ZFlp
        SetFasrLabs("F")
        ZMode = ZMd0
        For x = 1 To 8
            VLeft(x) = ZVL(x)
            VTop(x) = ZVT(x)
            VTag(x) = ZVTh(x)
        Next
LXX:
        Do
            cc = 0
            Select Case ZMode
                Case CallMode.ZRot
                    cv = 1
                Case CallMode.MRot
                    cv = 2
                Case CallMode.CSpl
                    ' Mode 3 matches side 1 on the first pass and side 2 on the second.
                    Select Case SecondPass
                        Case False
                            cv = 1
                        Case True
                            cv = 2
                    End Select
            End Select

            ' cv selects the side being matched: 1 reads ZEnd/ZFlip and ZShell, 2 reads MEnd/MFlip
            ' and MShell.
            Select Case cv
                Case 1
                    zp = ZEnd
                    zt = ZFlip
                Case 2
                    zp = MEnd
                    zt = MFlip
            End Select

            ' An end formation of 999 leaves without matching or touching any label.
            If zp = 999 Then Exit Sub

            Dim ds1 As New DataSet
            ' Only the first returned row is read; its column 22 string is kept in Fstr for the
            ' arrangement lookup.
            sCT = "SELECT * FROM Formations WHERE FormID = " & zp & ";"
            d1 = New OleDbDataAdapter(sCT, Connection)
            d1.Fill(ds1, "Forms")
            Fstr = ds1.Tables("Forms").Rows(0).Item(22).ToString

            Do
                For x = 1 To 8
                    sh(x) = ""
                    FVShell(x) = 0
                Next

                ' Columns 1 to 8 each hold one slot: characters 1-4 a left value, 5-8 a top value,
                ' 9-10 a piece code. Each zt step is a quarter turn that maps a coordinate c to
                ' 4400 - c and adds 8 to the code, wrapping past 31. For example, left 1200, top
                ' 3400, code 28 with zt 1 gives left 3400, top 3200, code 4.
                For x = 1 To 8
                    zz = ds1.Tables("Forms").Rows(0).Item(x).ToString
                    FVPiece(x) = Mid(zz, 9, 2)
                    Select Case zt
                        Case 0
                            bFormf(x) = Mid(zz, 1, 4)
                            bp(x) = Mid(zz, 5, 4)
                        Case 1
                            bFormf(x) = Mid(zz, 5, 4)
                            bp(x) = 5000 - CInt(Mid(zz, 1, 4)) - 600
                            FVPiece(x) = FVPiece(x) + 8
                            If FVPiece(x) > 31 Then FVPiece(x) = FVPiece(x) - 32
                        Case 2
                            bFormf(x) = 5000 - CInt(Mid(zz, 1, 4)) - 600
                            bp(x) = 5000 - CInt(Mid(zz, 5, 4)) - 600
                            FVPiece(x) = FVPiece(x) + 16
                            If FVPiece(x) > 31 Then FVPiece(x) = FVPiece(x) - 32
                        Case 3
                            bFormf(x) = 5000 - CInt(Mid(zz, 5, 4)) - 600
                            bp(x) = Mid(zz, 1, 4)
                            FVPiece(x) = FVPiece(x) + 24
                            If FVPiece(x) > 31 Then FVPiece(x) = FVPiece(x) - 32
                    End Select
                Next

                ' Slot x claims shell y when left, top and the last two digits of the shell's VTag
                ' all match. FVShell(y) then records the slot, and the first VTag character (the
                ' shell type) goes into sh(x). Exit For leaves only the y loop.
                For x = 1 To 8
                    For y = 1 To 8
                        Select Case cv
                            Case 1
                                If ZShell(y) <= 0 Then Continue For
                                sq = ZGetVTag(ZShell(y))
                                If bFormf(x) <> VLeft(sq) Then Continue For
                                If bp(x) <> VTop(sq) Then Continue For
                                If FVPiece(x) <> CInt(Right(CStr(VTag(sq)), 2)) Then Continue For
                                FVShell(y) = x
                                If ZMode <> 3 Then ShapeIds(x) = y
                                sh(x) = Mid(CStr(VTag(sq)), 1, 1)
                                Exit For
                            Case 2
                                If MShell(y) <= 0 Then Continue For
                                sq = ZGetVTag(MShell(y))
                                If bFormf(x) <> VLeft(sq) Then Continue For
                                If bp(x) <> VTop(sq) Then Continue For
                                If FVPiece(x) <> CInt(Right(CStr(VTag(sq)), 2)) Then Continue For
                                FVShell(y) = x
                                If ZMode <> 3 Then MirrID(x) = y
                                sh(x) = Mid(CStr(VTag(sq)), 1, 1)
                                Exit For
                        End Select

                    Next

                Next


                FormX = 0

                For x = 1 To 8
                    If FVShell(x) > 0 Then FormX = FormX + 1

                Next

                ' Exactly four matched shells count as a formation. cc allows three further
                ' quarter turns, so all four orientations are tried once, starting from the stored
                ' flip: a stored zt of 2 tries 2, 3, 0, then 1.
                If FormX <> 4 Then
                    If cc < 3 Then
                        zt += 1
                        If zt > 3 Then zt = 0
                        cc = cc + 1
                    Else
                        Exit Do
                    End If
                Else
                    GoTo FoundForm
                End If
            Loop

            ' When no orientation gives four matches, the routine beeps through NoMatch and leaves
            ' the side's formation unchanged.
            GoTo NoMatch

FoundForm:
            Select Case cv
                Case 1
                    For x = 1 To 8
                        If ZShell(x) > 0 Then ZPos(x) = FVShell(x)
                    Next

                Case 2
                    For x = 1 To 8
                        If MShell(x) > 0 Then MPos(x) = FVShell(x)
                    Next
            End Select

            ' FVShell is reused from here as a per-slot flag, while FormX sums the type digits of
            ' the four matched slots.
            FormX = 0
            For x = 1 To 8
                FVShell(x) = 0
                If Not IsNothing(sh(x)) And sh(x) <> "" Then FormX += CInt(sh(x))
            Next

            Select Case FormX
                Case Is = 6
                    FormX = 0
                    ' Each matched slot copies its type to the opposite slot (x + 4, wrapping, so
                    ' slot 6 pairs with 2). An opposite slot that is already filled sends the
                    ' routine to NoMatch. Setting FVShell on the copy keeps it from being mirrored
                    ' again when the loop reaches it.
                    For x = 1 To 8
                        If FVShell(x) = 0 And sh(x) <> "" Then
                            FormX = x + 4
                            If FormX > 8 Then FormX = FormX - 8
                            If sh(FormX) <> "" Then GoTo NoMatch
                            sh(FormX) = sh(x)
                            FVShell(FormX) = 1
                        End If
                    Next

                    ' The eight types joined together are compared with the six GetArrTag
                    ' patterns. For pattern x, the position y of digit x within the first six
                    ' characters of Fstr becomes the side's arrangement.
                    sh(0) = ""
                    For x = 1 To 8
                        sh(0) = sh(0) & sh(x)
                    Next
                    For x = 1 To 6
                        If sh(0) = GetArrTag(x) Then
                            For y = 1 To 6
                                If CInt(Mid(Fstr, y, 1)) = x Then
                                    Select Case cv
                                        Case 1
                                            ZArr = y
                                        Case 2
                                            MArr = y
                                    End Select
                                    GoTo NW3
                                End If
                            Next

                        End If
                    Next

                Case Else
                    ' For other sums, the opposite slot receives the other type ("1" pairs with
                    ' "2"), and both slots record their digit. For example, type "1" in slots 1-4
                    ' gives Fstr "11112222".
                    For x = 1 To 8
                        If FVShell(x) = 0 And sh(x) <> "" Then
                            FormX = x + 4
                            If FormX > 8 Then FormX = FormX - 8
                            If sh(FormX) <> "" Then GoTo NoMatch

                            Select Case sh(x)
                                Case Is = "1"
                                    sh(FormX) = "2"
                                    FVShell(x) = 1
                                    FVShell(FormX) = 2
                                Case Is = "2"
                                    sh(FormX) = "1"
                                    FVShell(x) = 2
                                    FVShell(FormX) = 1
                            End Select
                        End If
                    Next

                    Fstr = ""
                    For x = 1 To 8
                        Fstr = Fstr & FVShell(x)
                    Next

                    Select Case cv
                        Case 1
                            ' With the built Fstr, YGet in mode 0 supplies the arrangement for the
                            ' side's end formation.
                            ZArr = YGet(ZEnd, Fstr, 0)
                        Case 2
                            MArr = YGet(MEnd, Fstr, 0)
                    End Select
            End Select
NW3:
            ' The side takes its end formation and the orientation that matched. The label shows
            ' the name's two 20-character parts joined by a space, with the flip in brackets.
            Select Case cv
                Case 1
                    ZForm = ZEnd
                    ZFlip = zt
                    Str1 = GetFormName(ZForm, False)
                    Str1 = Trim(Mid(Str1, 1, 20)) & " " & Mid(Str1, 21, 20)
                    ZFormLabel.Content = Str1 & " (" & ZFlip & ")"
                Case 2
                    MForm = MEnd
                    MFlip = zt
                    Str1 = GetFormName(MForm, False)
                    Str1 = Trim(Mid(Str1, 1, 20)) & " " & Mid(Str1, 21, 20)
                    MFormLabel.Content = Str1 & " (" & MFlip & ")"
            End Select

            ' Mode 3 repeats the loop once for the M side; every other mode stops after one side.
            If (ZMode = 3 And Not SecondPass) Then
                SecondPass = True
            Else
                Exit Do
            End If
        Loop

        Select Case ZMode
            Case CallMode.ZRot
                ' Arrangements below 10 open panel 4 with the actives set for this side; higher
                ' ones open panel 5 and call YGet in mode 3.
                Select Case ZArr
                    Case Is < 10
                        ZActives(False)
                        YOpen(4)
                        YRegLab.Content = ""
                    Case Else
                        YOpen(5)
                        YGet(ZForm, Fstr, 3)
                End Select
                YCalls(ZForm)
                ActCode = GetActCode(ZForm)
                SquForm = ZForm
                ListCalls(ZForm)
            Case CallMode.MRot
                Select Case MArr
                    Case Is < 10
                        ZActives(True)
                        YOpen(4)
                        YRegLab.Content = ""
                    Case Else
                        YOpen(5)
                        YGet(MForm, Fstr, 3)
                End Select
                YCalls(MForm)
                ActCode = GetActCode(MForm)
                SquForm = MForm
                ListCalls(MForm)
            Case CallMode.CSpl
                YBlock = True
                YOpen(6)
                YRegLab.Content = ""
                GetActives(ZForm)
                ' In mode CSpl, ActCode keeps characters 2-4 of the formation's code behind a
                ' leading "1".
                ActCode = "1" & Mid(GetActCode(ZForm), 2, 3)
                SquForm = ZForm
                ListCalls(ZForm)
        End Select

        ' Immune is raised only while both combo selections are cleared, then dropped again.
        MState = "000" & ZSetMod()
        Immune = True
        ComFGroups.SelectedIndex = -1
        ComForms.SelectedIndex = -1
        Immune = False

        Exit Sub
NoMatch:
        VBeep(1)
        Exit Sub
ErrHan:
        ' Any run-time error continues at the statement after the one that failed.
        Resume Next
    End Sub


End Class
