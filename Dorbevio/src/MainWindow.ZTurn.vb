' Builds and starts an animated turn for the shell dancers selected by ZMode, with Index choosing
' one of seven kinds of turn code. For Index 7 it first gets a 16-character roll: it reads it from
' a stored move's motion text, or rebuilds it from the facings in the last executed frames. It
' then rebuilds frame 0 from the VTag, VLeft and VTop arrays and makes one pass per shell side (Z,
' M, or both when ZMode is 3). Each pass loads the formation, fills the eight slots with shell
' dancers and their mirrored partners, and derives a per-slot turn code. It then asks FindForm for
' the resulting formation and writes turn frames into ExFrames, plus four move frames when the
' result has end spots. It returns 1 once ExStart has been called and 0 when the turn is rejected.
Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Index 1 to 6 select how the per-slot code is produced; Index 7 replays a roll. Reads and
    ''' writes shared state throughout: ExFrames, ExDancer, VTag/VLeft/VTop, ZPos/MPos, CallLen,
    ''' ZEnd/ZFlip, MEnd/MFlip.
    ''' </summary>
    Private Function ZTurn(Index As Integer) As Integer
        Dim Flip As Boolean
        Dim FlipRes As Integer

        Dim act As Boolean

        Dim ix As Integer

        Dim a As Integer

        ' Characters 1 to 8 hold the Z-shell slots and 9 to 16 the M-shell slots. Each digit is 0
        ' for no turn, or 1 or 2 for the direction of that slot's last facing change.
        Dim roll As String = ""
        Dim typ As String
        typ = ""
        Dim motion As String = ""

        Dim RCode As String = ""

        ' CenterTurn(slot) holds the ExFrames dancer index placed in that slot, or 0 when the slot
        ' is empty. UnitTurn(slot) holds the digit GetActiveDcrs gives for that slot.
        Dim CenterTurn() As Integer
        Dim UnitTurn() As Integer
        ReDim CenterTurn(8)
        ReDim UnitTurn(8)

        ' Target facing per slot, always wrapped into 0 to 31.
        Dim TargetPos(8) As Integer

        Dim code As String
        code = ""

        Dim RMove As Integer
        Dim FormLeft() As Integer
        Dim FormTop() As Integer
        Dim FormDir() As Integer
        Dim RAct() As Integer

        ReDim FormDir(8)
        ReDim FormLeft(8)
        ReDim FormTop(8)
        ReDim RAct(8)

        Dim end1 As Integer
        Dim mst As Integer

        Dim fm As String
        Dim ShellSide As Integer

        Dim GenCode As String

        Dim zmst As Integer
        Dim vt As Integer
        Dim vd As Integer
        Dim vm As Integer
        Dim fr As Integer
        Dim x As Integer
        Dim pm As Integer
        Dim zset As Boolean

        Dim GenForm As Integer
        Dim FormsDs As DataSet
        Dim FormsDa As OleDbDataAdapter
        Dim SqlS As String
        Dim end2 As Integer

        Dim pos As Integer

        Dim IsRoll As Boolean

        FormsDs = New DataSet
        SqlS = ""

        ' Any runtime error jumps to L13, whose Resume Next skips the failing statement and
        ' carries on with the one after it. A failed query therefore does not stop the method.
        On Error GoTo L13

        If Index = 7 Then
            'use last move or last Z turn code
            If ZMode > 0 Then
                ' The turn is refused without a beep when MState's fourth character is "Z" and
                ' either its mode digit is neither ZMode nor 3, or its plane digit differs from
                ' ZPlane.
                If Mid(MState, 4, 1) = "Z" Then
                    zmst = Mid(MState, 5, 1)
                    If zmst <> ZMode And zmst <> 3 Then
                        Return 0
                    End If
                    zmst = Mid(MState, 6, 1)
                    If zmst <> ZPlane Then
                        Return 0
                    End If
                End If
                Select Case ZMode
                    Case CallMode.ZRot
                        RMove = LastZMove
                        RCode = LastZCode
                    Case CallMode.MRot
                        RMove = LastMove
                        RCode = LastCode
                    Case CallMode.CSpl
                        ' In CSpl mode RMove stays 0, so the roll is always rebuilt from frames.
                        GoTo L3
                End Select
            End If
            If RMove > 0 Then
                Dim RMoveDs As DataSet
                Dim RMoveDa As OleDbDataAdapter
                RMoveDs = New DataSet
                SqlS = "SELECT * FROM Moves WHERE MvID = ?;"
                RMoveDa = New OleDbDataAdapter(SqlS, Connection)
                RMoveDa.SelectCommand.Parameters.AddWithValue("MvID", RMove)
                RMoveDa.Fill(RMoveDs, "Moves")
                ' Column 4 of the Moves row is the motion text that is searched for the roll. A
                ' value of just "X" means the move has no usable roll.
                motion = RMoveDs.Tables("Moves").Rows(0)(4).ToString()

                ' When ActChanged is set, an unusable stored roll falls back to rebuilding from
                ' frames instead of being refused.
                If motion = "X" Then
                    Select Case ActChanged
                        Case False
                            VBeep(1)
                            Return 0
                        Case True
                            GoTo L3
                    End Select
                End If

                If Len(motion) > 1 Then
                    ' The scan looks for "X" followed by the 4-character RCode. The segment after
                    ' it must hold 4 roll digits and then a 3-digit end value before any further
                    ' "X".
                    For a = 1 To Len(motion) - 4
                        'search roll
                        If Mid(motion, a, 1) = "X" And Mid(motion, a + 1, 4) = RCode Then
                            'if 5th character = X or end of string then error
                            If Mid(motion, a + 5, 1) = "X" Or a > Len(motion) - 5 Then
                                Select Case ActChanged
                                    Case False
                                        VBeep(1)
                                        Return 0
                                    Case True
                                        GoTo L3
                                End Select
                            End If

                            ' Example: with "X" at position a, the code is at a+1..a+4, the roll
                            ' at a+5..a+8 and the end value at a+9..a+11. So "XABCD1200017" with
                            ' RCode "ABCD" gives roll "1200" and end1 = 17.
                            end1 = Mid(motion, a + 9, 3)
                            motion = Mid(motion, a + 5, 4)
                            ' The 4 roll digits are doubled so that slot n and slot n+4 share a
                            ' digit. ZRot puts them in the Z half (end value kept in end2); MRot
                            ' puts them in the M half (end value kept in mst).
                            roll = roll & motion & motion
                            Select Case ZMode
                                Case CallMode.ZRot
                                    roll = roll & "00000000"
                                    end2 = end1
                                Case CallMode.MRot
                                    roll = "00000000" & roll
                                    mst = end1
                            End Select
                            GoTo L2
                        End If
                    Next
                End If
' Reached only when a matching segment was found. If no segment matched, roll is still empty and
' the next test sends control on to L3.
L2:
            End If
            ' A non-empty roll skips the rebuild at L3.
            If roll <> "" Then GoTo L7

' Rebuilds the roll from the frames of the last executed call. end2 and mst are cleared here, so
' FindForm later gets 0 as its end value on this path.
L3:
            roll = ""
            end2 = 0
            mst = 0
            Select Case ZMode
                Case CallMode.Main
                    roll = GetRoll()
                Case CallMode.ZRot, CallMode.MRot, CallMode.CSpl
                    ' With OrientTolerance set, the last 4 frames are ignored because they only
                    ' reorient dancers after the call.
                    Select Case OrientTolerance
                        Case False
                            end1 = CallLen
                        Case True
                            end1 = CallLen - 4    'only compare up to call
                    End Select
                    'make roll
                    roll = "0000000000000000"
                    For ix = 1 To 8
                        pm = 0
                        ' Walks backward from the last frame to find the most recent facing change
                        ' for dancer ix. Differences of 0 or of size 13 to 20 are passed over.
                        ' Example: facing 30 then 2 gives -28, which is under -20, so it counts as
                        ' a forward wrap and pm = 1. Facing 5 then 2 gives -3, so pm = 2.
                        For a = end1 To 1 Step -1
                            vt = ExFrames(a, ix, 2) - ExFrames(a - 1, ix, 2)
                            Select Case vt
                                Case Is < -20
                                    pm = 1
                                    Exit For
                                Case 1 To 12
                                    pm = 1
                                    Exit For
                                Case -12 To -1
                                    pm = 2
                                    Exit For
                                Case Is > 20
                                    pm = 2
                                    Exit For
                            End Select
                        Next
                        If pm > 0 Then
                            Select Case ZMode
                                Case CallMode.ZRot, CallMode.CSpl
                                    For a = 1 To 8
                                        If ExDancer(ix) = ZShell(a) Then
                                            ' The digit is placed at the Z slot of the shell entry
                                            ' holding this dancer; the first matching entry wins.
                                            Mid(roll, ZPos(a), 1) = pm
                                            Exit For
                                        End If
                                    Next
                            End Select
                            Select Case ZMode
                                Case CallMode.MRot, CallMode.CSpl
                                    For a = 1 To 8
                                        If ExDancer(ix) = MShell(a) Then
                                            ' M-shell slots are offset by 8 into the second half
                                            ' of the roll. CSpl fills both halves.
                                            Mid(roll, MPos(a) + 8, 1) = pm
                                            Exit For
                                        End If
                                    Next
                            End Select
                        End If
                    Next
            End Select
        End If
L7:
        ' Frame 0 is rebuilt from the tags. The first two characters of VTag are the dancer id,
        ' and the rest is facing. Example: VTag 1207 gives dancer 12 and facing 1207 - 1200 = 7.
        ExClear()
        For a = 1 To 8
            ExDancer(a) = Mid(VTag(a), 1, 2)
            ExFrames(0, a, 0) = VLeft(a)
            ExFrames(0, a, 1) = VTop(a)
            ExFrames(0, a, 2) = VTag(a) - (ExDancer(a) * 100)
        Next
        For a = 1 To 8
            ' Each active index starts out mapped to itself.
            ShAct(a) = a
        Next

        If MLoad = False Then
            ' Outside of loading, ZSetMod supplies the routine code. This replaces any RCode taken
            ' from LastZCode or LastCode above.
            RCode = ZSetMod()
        End If

        ' The first pass handles the Z shell. Only when ZMode is 3 does a second pass with zset
        ' True handle the M shell.
        Do
            Select Case ZMode
                Case CallMode.ZRot
                    ShellSide = 1
                Case CallMode.MRot
                    ShellSide = 2
                Case CallMode.CSpl
                    Select Case zset
                        Case False
                            ShellSide = 1
                        Case True
                            ShellSide = 2
                    End Select
            End Select
            Select Case ShellSide
                Case 1
                    GenForm = ZForm
                Case 2
                    GenForm = MForm
            End Select
            SqlS = "SELECT * FROM Formations WHERE FormID = ?;"
            FormsDs = New DataSet
            FormsDa = New OleDbDataAdapter(SqlS, Connection)
            FormsDa.SelectCommand.Parameters.AddWithValue("FormID", GenForm)
            FormsDa.Fill(FormsDs, "Form")
            ' A formation whose column 33 is positive cannot be turned, so the call is refused.
            If CInt(FormsDs.Tables("Form").Rows(0)(33)) > 0 Then
                VBeep(1)
                Return 0
            End If

            GetActives(GenForm)

            'set vtags and place actives from zpos or mpos
            For a = 1 To 8
                ' For each slot, the search finds the shell entry whose ZPos or MPos equals the
                ' slot; if several match, the last one wins. That entry's frame-0 tag, spot and
                ' facing move into the slot.
                CenterTurn(a) = 0
                pos = 0
                Select Case ShellSide
                    Case 1
                        For ix = 1 To 8
                            If ZPos(ix) = a Then
                                pos = ix
                            End If
                        Next
                    Case 2
                        For ix = 1 To 8
                            If MPos(ix) = a Then
                                pos = ix
                            End If
                        Next
                End Select
                If pos > 0 Then
                    CenterTurn(a) = pos
                    VTag(a) = ExDancer(pos) * 100 + ExFrames(0, pos, 2)
                    VLeft(a) = ExFrames(0, pos, 0)
                    VTop(a) = ExFrames(0, pos, 1)
                    TargetPos(a) = ExFrames(0, pos, 2)
                    ' The opposite slot is four places on with wrap; for example, slot 6 pairs
                    ' with slot 2. It gets the facing turned by 16 of the 32 steps: facing 20
                    ' becomes 36 - 32 = 4.
                    vd = a + 4
                    If vd > 8 Then
                        vd = vd - 8
                    End If
                    TargetPos(vd) = TargetPos(a) + 16
                    If TargetPos(vd) > 31 Then
                        TargetPos(vd) = TargetPos(vd) - 32
                    End If
                    Select Case Mid(VTag(a), 1, 1)
                        Case "1"
                            ' The opposite slot's tag keeps the first digit of this slot's tag and
                            ' carries the new facing in its last digits.
                            VTag(vd) = 1000 + TargetPos(vd)
                        Case "2"
                            VTag(vd) = 2000 + TargetPos(vd)
                    End Select
                    ' The spot is reflected through the point (2200, 2200); for example, left 1800
                    ' becomes 2600. Slots run 1 to 8, so a filled slot a+4 overwrites the values
                    ' set earlier for slot a.
                    VLeft(vd) = 4400 - VLeft(a)
                    VTop(vd) = 4400 - VTop(a)
                End If
            Next

            Select Case Index
                Case 1
                    CallLen = 8
                    code = AnalyzeTurnU(False, GenForm)
                    ' When AnalyzeTurnU gives all zeros for Index 1, the code falls back to 3 in
                    ' every slot.
                    If CInt(code) = 0 Then code = "33333333"
                Case 2
                    CallLen = 4
                    code = AnalyzeTurnU(True, GenForm)
                Case 3
                    CallLen = 4
                    code = "22222222"
                Case 4
                    CallLen = 4
                    code = "11111111"
                Case 5
                    CallLen = 4
                    code = AnalyzeTurnCT(False)
                Case 6
                    CallLen = 4
                    code = AnalyzeTurnCT(True)
                Case 7
                    CallLen = 4
                    IsRoll = True
                    For ix = 1 To 8
                        RAct(ix) = 0
                    Next
                    Select Case ShellSide
                        Case 1
                            For fr = 1 To 8
                                ' Each nonzero roll digit is copied to its slot and to the
                                ' opposite slot. For example, a Z half of "10000000" gives code
                                ' "10001000".
                                pos = Mid(roll, fr, 1)
                                If pos > 0 Then
                                    RAct(fr) = pos
                                    vd = fr + 4
                                    If vd > 8 Then
                                        vd = vd - 8
                                    End If
                                    RAct(vd) = pos
                                End If
                            Next
                        Case 2
                            For fr = 1 To 8
                                pos = Mid(roll, fr + 8, 1)
                                If pos > 0 Then
                                    RAct(fr) = pos
                                    vd = fr + 4
                                    If vd > 8 Then
                                        vd = vd - 8
                                    End If
                                    RAct(vd) = pos
                                End If
                            Next
                    End Select

                    code = ""
                    For x = 1 To 8
                        code = code & RAct(x)
                    Next
            End Select

            ' An empty or all-zero code means no slot turns, so the call is refused.
            If code = "" Then
                VBeep(1)
                Return 0
            End If

            If CInt(code) = 0 Then
                VBeep(1)
                Return 0
            End If

            typ = GetActiveDcrs(code)
            If typ = "" Then
                VBeep(1)
                Return 0
            End If
            ' The result is doubled, so a four-character result from GetActiveDcrs is reused for
            ' slots 5 to 8.
            typ = typ & typ
            For x = 1 To 8
                UnitTurn(x) = Mid(typ, x, 1)
            Next

            For x = 1 To 8
                If CenterTurn(x) > 0 Then
                    If UnitTurn(x) > 0 Then
                        ' Codes 1 and 2 move the target facing 8 steps forward or back; codes 3
                        ' and 4 move it 16 steps. Example: facing 28 with code 1 gives 36, which
                        ' wraps to 4, and the opposite slot gets 20.
                        Select Case CInt(Mid(code, x, 1))
                            Case 1
                                TargetPos(x) = TargetPos(x) + 8
                            Case 2
                                TargetPos(x) = TargetPos(x) - 8
                            Case 3
                                TargetPos(x) = TargetPos(x) + 16
                            Case 4
                                TargetPos(x) = TargetPos(x) - 16
                        End Select
                        If TargetPos(x) > 31 Then
                            TargetPos(x) = TargetPos(x) - 32
                        End If
                        If TargetPos(x) < 0 Then
                            TargetPos(x) = TargetPos(x) + 32
                        End If
                        vd = x + 4
                        If vd > 8 Then
                            vd = vd - 8
                        End If
                        TargetPos(vd) = TargetPos(x) + 16
                        If TargetPos(vd) > 31 Then
                            TargetPos(vd) = TargetPos(vd) - 32
                        End If
                    End If
                End If
            Next

            For x = 1 To 8
                ' Frame 273 stores the target spots and facings before FindForm is called.
                ExFrames(273, x, 0) = VLeft(x)
                ExFrames(273, x, 1) = VTop(x)
                ExFrames(273, x, 2) = TargetPos(x)
            Next

            ' These are reset so that any value seen after FindForm comes from that call. FlipCode
            ' still being -1 counts as no result.
            OrientTolerance = False
            FlipCode = -1

            Select Case zset
                Case False
                    ' The first pass passes the Z end value (end2) and the second pass the M end
                    ' value (mst). Both are nonzero only when the roll came from a stored move.
                    end1 = end2
                Case True
                    end1 = mst
            End Select
            typ = FindForm(GenForm, IsRoll, end1, False, Index)

            Flip = False
            If FlipCode > -1 Then
                If FlipCode = 1 Then
                    Flip = True
                End If
                ' The first three characters are the resulting formation id (FlipRes) and the rest
                ' is the active-slot code (GenCode). A zero id or an empty code rejects the turn.
                GenCode = Mid(typ, 4)
                FlipRes = Mid(typ, 1, 3)
                If FlipRes <> 0 And GenCode <> "" Then GoTo L8
            End If

            VBeep(1)
            Return 0
L8:

            ' Each turning dancer rotates 2 facing steps per frame while staying in place: +2 for
            ' unit codes 1 and 3, and -2 for 2 and 4. Example: from facing 30 over CallLen 4, the
            ' frames read 0, 2, 4, 6.
            For x = 1 To 8
                If CenterTurn(x) > 0 And UnitTurn(x) > 0 Then
                    vd = CenterTurn(x)
                    Select Case UnitTurn(x)
                        Case 1, 3
                            vt = 2
                        Case 2, 4
                            vt = -2
                    End Select
                    For a = 1 To CallLen
                        vm = ExFrames(a - 1, vd, 2) + vt
                        If vm > 31 Then
                            vm = vm - 32
                        End If
                        If vm < 0 Then
                            vm = vm + 32
                        End If
                        ExFrames(a, vd, 2) = vm
                        ExFrames(a, vd, 0) = (ExFrames(a - 1, vd, 0))
                        ExFrames(a, vd, 1) = (ExFrames(a - 1, vd, 1))
                    Next
                End If
            Next

            Select Case ShellSide
                Case 1
                    ZEnd = FlipRes
                    ' The flip count of the side just processed is kept in the range 0 to 3. Its
                    ' end formation becomes FlipRes.
                    If Flip Then ZFlip = ZFlip + 1
                    If ZFlip > 3 Then
                        ZFlip = ZFlip - 4
                    End If
                Case 2
                    MEnd = FlipRes
                    If Flip Then MFlip = MFlip + 1
                    If MFlip > 3 Then
                        MFlip = MFlip - 4
                    End If
            End Select

            SqlS = "SELECT * FROM Formations WHERE FormID = ?;"
            FormsDs = New DataSet
            FormsDa = New OleDbDataAdapter(SqlS, Connection)
            FormsDa.SelectCommand.Parameters.AddWithValue("FormID", FlipRes)
            FormsDa.Fill(FormsDs, "Form")

            If CInt(GenCode) <> 0 Then
                For ix = 1 To 8
                    ' Columns 1 to 8 hold the formation spots: characters 1-4 are left, 5-8 are
                    ' top and 9-10 are facing.
                    fm = FormsDs.Tables("Form").Rows(0)(ix).ToString()
                    FormDir(ix) = Mid(fm, 9, 2)
                    Select Case Flip
                        Case False
                            FormLeft(ix) = Mid(fm, 1, 4)
                            FormTop(ix) = Mid(fm, 5, 4)
                        Case True
                            FormLeft(ix) = Mid(fm, 5, 4)
                            ' A flip swaps the axes and turns facing by 8. Example: "1800260012"
                            ' becomes left 2600, top 4400 - 1800 = 2600, facing 20.
                            FormTop(ix) = 4400 - CInt(Mid(fm, 1, 4))
                            FormDir(ix) = FormDir(ix) + 8
                            If FormDir(ix) > 31 Then
                                FormDir(ix) = FormDir(ix) - 32
                            End If
                    End Select
                Next

                For vd = 1 To 4
                    ' GenCode gives the formation spot for slots 1 to 4. Slots 5 to 8 use the spot
                    ' four places on, wrapped into 1 to 8.
                    RAct(vd) = Mid(GenCode, vd, 1)
                    RAct(vd + 4) = RAct(vd) + 4
                    If RAct(vd + 4) > 8 Then
                        RAct(vd + 4) = RAct(vd + 4) - 8
                    End If
                Next
                ExComplete(8)

                For x = 1 To 8
                    If CenterTurn(x) > 0 Then
                        vd = CenterTurn(x)
                        ' Four frames after the turn, each dancer stands on its assigned formation
                        ' spot and keeps its final facing.
                        ExFrames(CallLen + 4, vd, 0) = FormLeft(RAct(x))
                        ExFrames(CallLen + 4, vd, 1) = FormTop(RAct(x))
                        ExFrames(CallLen + 4, vd, 2) = ExFrames(CallLen, vd, 2)
                        ' Frames CallLen+1..CallLen+3 step toward the end spot by delta /
                        ' 4, truncated toward zero. The last frame is set exactly, so
                        ' truncation never accumulates. Example with a move of
                        ' 1000: +250, +500, +750, then 1000.
                        For a = CallLen + 1 To CallLen + 3
                            ExFrames(a, vd, 2) = ExFrames(CallLen, vd, 2)
                            ExFrames(a, vd, 0) = (ExFrames(a - 1, vd, 0)) + Fix((ExFrames(CallLen + 4, vd, 0) - ExFrames(CallLen, vd, 0)) / 4)
                            ExFrames(a, vd, 1) = (ExFrames(a - 1, vd, 1)) + Fix((ExFrames(CallLen + 4, vd, 1) - ExFrames(CallLen, vd, 1)) / 4)
                        Next
                    End If
                Next
                ' Marks that four move frames were added, so the call length grows by 4 after the
                ' loop.
                act = True
            End If

            ' When FindForm sets OrientTolerance, the final facings are replaced by the facings of
            ' the formation spots they landed on.
            If OrientTolerance Then
                Select Case CInt(GenCode)
                    Case 0
                        ' The final frame is CallLen when there are no move frames, and CallLen +
                        ' 4 when there are.
                        vm = CallLen
                    Case Else
                        vm = CallLen + 4
                End Select

                For ix = 1 To 8
                    fm = FormsDs.Tables("Form").Rows(0)(ix).ToString()
                    vt = Mid(fm, 9, 2)
                    Select Case Flip
                        Case False
                            FormLeft(1) = Mid(fm, 1, 4)
                            FormTop(1) = Mid(fm, 5, 4)
                        Case True
                            FormLeft(1) = Mid(fm, 5, 4)
                            ' 5000 - left - 600 equals 4400 - left, the same flip as above.
                            FormTop(1) = 5000 - CInt(Mid(fm, 1, 4)) - 600
                            vt = vt + 8
                            If vt > 31 Then
                                vt = vt - 32
                            End If
                    End Select
                    For fr = 1 To 8
                        If CenterTurn(fr) > 0 Then
                            vd = CenterTurn(fr)
                            ' Only the first dancer found on this exact spot takes the facing; the
                            ' inner Exit For leaves just the dancer search.
                            If ExFrames(vm, vd, 0) = FormLeft(1) Then
                                If ExFrames(vm, vd, 1) = FormTop(1) Then
                                    ExFrames(vm, vd, 2) = vt
                                    Exit For
                                End If
                            End If
                        End If
                    Next
                Next
            End If

            ' The second pass runs only once, because zset is True after the first pass.
            If ZMode = 3 And zset = False Then
                zset = True
            Else
                Exit Do
            End If
        Loop

        If act Then
            ' After both passes, the added move frames are counted in CallLen.
            CallLen = CallLen + 4
        End If

        ExComplete(8)

        If MLoad = False Then
            ' The turn's name is taken from the tooltip of the label that matches Index.
            Dim lb As Label = CType(GrdMain.FindName("CLabGen" & Index), Label)

            CrtName = lb.ToolTip.ToString()

            LastForm = SquForm
            If Index = 1 Then
                CrtBeats = 4
            Else
                CrtBeats = 2
            End If

            ' Each Index gets its own reserved move id; for example, Index 3 gives 990000 + 3000 =
            ' 993000.
            RMove = 990000 + (Index * 1000)

            WriteRoutine(RMove, RCode)
        End If

        UpdateVTags()

        ' Execution restarts from step 0 of the frames just built.
        CStep = 0
        Exec = 4
        ExStart()
        Return 1
L13:
        ' Returns to the statement after the one that raised the error.
        Resume Next

    End Function

End Class
