Imports System.IO
Imports System.Math
Imports System.Data.OleDb
Imports SharpGL
Imports SharpGL.OpenGL
Imports SharpGL.SceneGraph.Primitives
Imports System.Speech.Synthesis
Imports WinForms = System.Windows.Forms
Imports System.Globalization.CultureInfo
Imports System.Windows.Media.Animation
Imports System.Windows.Media
Imports System.Windows.Threading

Partial Friend Module MainModule

   ''' <summary>
   ''' Works only on the current MacStep frame. The chosen column dancer and row dancer each have
   ''' their partner half the dancer count away. Each pair's X and Y values (slots 0 and 1) are
   ''' snapped to a multiple of 100. Facing (slot 2) is left as it is.
   ''' </summary>
   Public Sub ExMacroCCorrect()
'- Corrects selected CPAIR grid to editor post-correction Cpairs

        On Error Resume Next

        ' An empty CPair means no pair is selected, so nothing is changed.
        If CPair = "" Then
            Exit Sub
        End If

        Dim J As Integer
        Dim FICColP As Boolean
        Dim FICRowP As Boolean
        Dim ColO As Integer
        Dim RowO As Integer
        Dim CColP As Integer
        Dim CRowP As Integer

        ' CPair holds two-digit column and row dancer numbers with DcNum 12, one-digit otherwise.
        If DcNum = 12 Then
            CColP = Mid(CPair, 1, 2)
            CRowP = Mid(CPair, 3, 2)
        Else
            CColP = Mid(CPair, 1, 1)
            CRowP = Mid(CPair, 2, 1)
        End If
        ' The opposite dancer is half the dancer count further on, wrapping past DcNum. With DcNum
        ' 8, dancer 3 gives 7, and dancer 6 gives 10, which wraps to 2. With DcNum 12, dancer 9
        ' gives 15, which wraps to 3.
        ColO = CColP + CInt(DcNum / 2)
        If ColO > DcNum Then ColO = ColO - DcNum
        RowO = CRowP + CInt(DcNum / 2)
        If RowO > DcNum Then RowO = RowO - DcNum

        ' Only the first two characters of CustBlock are checked, one digit each. A dancer found
        ' there keeps both its own and its opposite's coordinates unsnapped.
        If CustBlock <> "" Then
            For J = 1 To 2
                If CInt(Mid(CustBlock, J, 1)) = CColP Then FICColP = True
                If CInt(Mid(CustBlock, J, 1)) = CRowP Then FICRowP = True
            Next
        End If

        If FICColP = False Then
            ' CInt rounds halves to even, so 1449 becomes 1400, 1450 also becomes 1400 (14.5
            ' rounds to 14), and 1550 becomes 1600 (15.5 rounds to 16).
            ExFrames(MacStep, CColP, 0) = CInt(ExFrames(MacStep, CColP, 0) / 100) * 100
            ExFrames(MacStep, CColP, 1) = CInt(ExFrames(MacStep, CColP, 1) / 100) * 100
            ExFrames(MacStep, ColO, 0) = CInt(ExFrames(MacStep, ColO, 0) / 100) * 100
            ExFrames(MacStep, ColO, 1) = CInt(ExFrames(MacStep, ColO, 1) / 100) * 100
        End If

        If FICRowP = False Then
            ExFrames(MacStep, CRowP, 0) = CInt(ExFrames(MacStep, CRowP, 0) / 100) * 100
            ExFrames(MacStep, CRowP, 1) = CInt(ExFrames(MacStep, CRowP, 1) / 100) * 100
            ExFrames(MacStep, RowO, 0) = CInt(ExFrames(MacStep, RowO, 0) / 100) * 100
            ExFrames(MacStep, RowO, 1) = CInt(ExFrames(MacStep, RowO, 1) / 100) * 100
        End If

    End Sub


    ''' <summary>
    ''' Places the selected pair symmetrically about the clicked point (CLeft, CTop), each CDist
    ''' away along a direction set by Orient. Each partner then gets the point-mirrored position and
    ''' the facing turned half a circle. Dancers listed in CMBlock or CustBlock are left untouched,
    ''' together with their partners.
    ''' </summary>
    Public Sub ExMacroCPlace(ByVal CLeft As Integer, ByVal CTop As Integer, ByVal Orient As Integer)
'- Updates mapped ExFrames to a chosen Cpair by clicking a DrawView

        On Error Resume Next

        If CPair = "" Then
            Exit Sub
        End If

        Dim J As Integer
        Dim Ch As Integer
        Dim ColL As Integer
        Dim RowL As Integer
        Dim CColL As Integer
        Dim CRowL As Integer
        Dim FIColL As Boolean
        Dim FIRowL As Boolean
        Dim Cp As Integer
        Dim ColA As Integer
        Dim ColL2 As Integer
        Dim RowL2 As Integer
        Dim OrientA As Integer
        Dim QuadAngle As Single
        Dim XY As Integer

        ' XY is the mirroring constant for the frame size. For any DcNum other than 8 or 12, XY
        ' and the parsed dancer numbers stay 0.
        Select Case DcNum
            Case 8
                XY = 5000
                CColL = Mid(CPair, 1, 1)
                CRowL = Mid(CPair, 2, 1)
            Case 12
                XY = 7000
                CColL = Mid(CPair, 1, 2)
                CRowL = Mid(CPair, 3, 2)
        End Select

        ' Every character of CMBlock is compared as a digit, unlike CustBlock below, where only
        ' the first two are read.
        If CMBlock <> "" Then
            For J = 1 To Len(CMBlock)
                Ch = Mid(CMBlock, J, 1)
                If Ch = CColL Then FIColL = True
            Next
            For J = 1 To Len(CMBlock)
                Ch = Mid(CMBlock, J, 1)
                If Ch = CRowL Then FIRowL = True
            Next
        End If

        If CustBlock <> "" Then
            For J = 1 To 2
                If CInt(Mid(CustBlock, J, 1)) = CColL Then FIColL = True
                If CInt(Mid(CustBlock, J, 1)) = CRowL Then FIRowL = True
            Next
        End If

        ' Cp is the partner of the column dancer and ColA the partner of the row dancer, using the
        ' same half-count wrap as ExMacroCCorrect.
        Cp = CColL + CInt(DcNum / 2)
        If Cp > DcNum Then Cp = Cp - DcNum
        ColA = CRowL + CInt(DcNum / 2)
        If ColA > DcNum Then ColA = ColA - DcNum
        ' Orient counts 32 steps per full turn, so adding 16 and wrapping at 32 gives the opposite
        ' facing. For example, 20 becomes 36, which wraps to 4.
        OrientA = Orient + 16
        If OrientA > 31 Then OrientA = OrientA - 32

        ' Each quadrant of 8 steps swaps sine and cosine and their signs, so the offset turns
        ' 11.25 degrees per step. With Orient 0 the first dancer sits CDist left of the click, at
        ' the same row. With Orient 8 it sits CDist below the click. The second dancer is always
        ' the exact opposite of the first. An Orient outside 0 to 31 leaves every position at 0.
        Select Case Orient
            Case 0 To 7
                    QuadAngle = (PI / 2) * Orient / 8
                    ColL = CLeft - Fix(CDist * Cos(QuadAngle))
                    RowL = CTop + Fix(CDist * Sin(QuadAngle))
                    ColL2 = CLeft + Fix(CDist * Cos(QuadAngle))
                    RowL2 = CTop - Fix(CDist * Sin(QuadAngle))
            Case 8 To 15
                    QuadAngle = (PI / 2) * (Orient - 8) / 8
                    ColL = CLeft + Fix(CDist * Sin(QuadAngle))
                    RowL = CTop + Fix(CDist * Cos(QuadAngle))
                    ColL2 = CLeft - Fix(CDist * Sin(QuadAngle))
                    RowL2 = CTop - Fix(CDist * Cos(QuadAngle))
            Case 16 To 23
                    QuadAngle = (PI / 2) * (Orient - 16) / 8
                    ColL = CLeft + Fix(CDist * Cos(QuadAngle))
                    RowL = CTop - Fix(CDist * Sin(QuadAngle))
                    ColL2 = CLeft - Fix(CDist * Cos(QuadAngle))
                    RowL2 = CTop + Fix(CDist * Sin(QuadAngle))
            Case 24 To 31
                    QuadAngle = (PI / 2) * (Orient - 24) / 8
                    ColL = CLeft - Fix(CDist * Sin(QuadAngle))
                    RowL = CTop - Fix(CDist * Cos(QuadAngle))
                    ColL2 = CLeft + Fix(CDist * Sin(QuadAngle))
                    RowL2 = CTop + Fix(CDist * Cos(QuadAngle))
        End Select

        ' Each dancer is written only if it is not locked. Its partner is written in the same
        ' block, so a locked dancer also keeps its partner.
        If FIColL = False Then
            ExFrames(MacStep, CColL, 0) = ColL
            ExFrames(MacStep, CColL, 1) = RowL
            ExFrames(MacStep, CColL, 2) = Orient
            ' The partner is the point reflection XY - value - 600 on both axes. With DcNum 8 and
            ' ColL 1000, the partner's X is 5000 - 1000 - 600 = 3400.
            ExFrames(MacStep, Cp, 0) = XY - ExFrames(MacStep, CColL, 0) - 600
            ExFrames(MacStep, Cp, 1) = XY - ExFrames(MacStep, CColL, 1) - 600
            ExFrames(MacStep, Cp, 2) = OrientA
        End If

        If FIRowL = False Then
            ExFrames(MacStep, CRowL, 0) = ColL2
            ExFrames(MacStep, CRowL, 1) = RowL2
            ExFrames(MacStep, CRowL, 2) = Orient
            ExFrames(MacStep, ColA, 0) = XY - ExFrames(MacStep, CRowL, 0) - 600
            ExFrames(MacStep, ColA, 1) = XY - ExFrames(MacStep, CRowL, 1) - 600
            ExFrames(MacStep, ColA, 2) = OrientA
        End If

    End Sub


    ''' <summary>
    ''' Rebuilds one OpenGL display list per dancer from the records in GlMsg, then renders them
    ''' through DDDDraw. Lists are numbered 1, 2, … in the order the dancers are drawn.
    ''' </summary>
    Public Sub DDDUpdate(ByVal View As SharpGL.WPF.OpenGLControl, ByVal VScroll As Integer, ByVal HScroll As Integer)

        On Error GoTo ErrorHandler

        ' Each record is 8 characters, so fewer than 64 characters cannot fill eight dancers. A
        ' fixed default string is used instead.
        If GlMsg = "" Or Len(GlMsg) < 64 Then GlMsg = "1100274721003747120847372208472713163717231627171424172724241737"
        Dim Col, DancerKind, Ch, n, i As Integer
        Dim Col2 As Integer
        Dim MarkT As Integer
        ' One quadric is shared by every figure drawn in this pass and deleted only after drawing
        ' has finished.
        Dim OType As Long = GlPrimary.NewQuadric()

        ' Record layout: characters 1–2 are the colour code, whose first digit is also the dancer
        ' kind. Characters 3–4 are the facing step, and characters 5–6 and 7–8 are X and Y, each
        ' stored plus 10.
        For i = 1 To Len(GlMsg) Step 8
            Col2 = Col2 + 1
            ' Col2 cycles 1 to DcNum/2 to pick the mark flag. With DcNum 8, records 1–4 use marks
            ' 1–4 and record 5 uses mark 1 again.
            If Col2 > CInt(DcNum / 2) Then Col2 = Col2 - CInt(DcNum / 2)
            Ch = Mid(GlMsg, i, 2)

            If Main.ChkColBW.IsChecked Then
                Col = 2
            Else
                ' The code maps to ICol index 2 × (second digit − 1) + first digit, so code 23
                ' uses ICol(6). A code outside these twelve leaves Col at the previous record's
                ' value.
                Select Case Ch
                    Case 11 : Col = ICol(1)
                    Case 21 : Col = ICol(2)
                    Case 12 : Col = ICol(3)
                    Case 22 : Col = ICol(4)
                    Case 13 : Col = ICol(5)
                    Case 23 : Col = ICol(6)
                    Case 14 : Col = ICol(7)
                    Case 24 : Col = ICol(8)
                    Case 15 : Col = ICol(9)
                    Case 25 : Col = ICol(10)
                    Case 16 : Col = ICol(11)
                    Case 26 : Col = ICol(12)
                End Select
            End If

            ' Marking is suppressed while MRun is set or the mark checkbox is off. Otherwise it
            ' comes from ActMark for this Col2.
            If MRun = True Or Not Main.ChkColMark.IsChecked Then
                MarkT = 0
            Else
                MarkT = ActMark(Col2)
            End If

            ' DView 5 forces every record to the first figure type and DView 6 to the second,
            ' whatever the record says. Any other kind value draws nothing and uses no list
            ' number.
            DancerKind = (Mid(GlMsg, i, 1))
            Select Case DView
                Case 5 : DancerKind = 1
                Case 6 : DancerKind = 2
            End Select

            Select Case DancerKind
                Case 1
                    ' n becomes the display list number, so lists are packed 1..n with no gaps for
                    ' skipped records.
                    n = n + 1
                    ' Subtracting 10 restores the stored X and Y. For example, "32" yields 22, the
                    ' centre in square mode.
                    DrawBoy(OType, CInt(Mid(GlMsg, i + 4, 2)) - 10, CInt(Mid(GlMsg, i + 6, 2)) - 10, Mid(GlMsg, i + 2, 2), Col, n, MarkT)
                Case 2
                    n = n + 1
                    DDDGirl(OType, CInt(Mid(GlMsg, i + 4, 2)) - 10, CInt(Mid(GlMsg, i + 6, 2)) - 10, Mid(GlMsg, i + 2, 2), Col, n, MarkT)
            End Select

        Next i
        ' Compiling with GL_COMPILE only records the lists, so drawing happens here. The quadric
        ' is released afterwards.
        DDDDraw(View, VScroll, HScroll)
        GlPrimary.DeleteQuadric(OType)
        Exit Sub

ErrorHandler:
        Resume Next
    End Sub


    ''' <summary>
    ''' Clears the buffers and sets a camera 12 units up the Z axis looking at the origin. It tilts
    ''' by VScroll around X and spins by HScroll around Z, then replays the display lists. Push/Pop
    ''' keeps the matrix unchanged between calls.
    ''' </summary>
    Public Sub DDDDraw(ByVal View As SharpGL.WPF.OpenGLControl, ByVal VScroll As Integer, ByVal HScroll As Integer)

        On Error Resume Next

        GlPrimary.Clear(OpenGL.GL_COLOR_BUFFER_BIT Or OpenGL.GL_DEPTH_BUFFER_BIT)
        GlPrimary.PushMatrix()
        GlPrimary.LookAt(0.0, 0.0, 12.0, 0.0, 0.0, 0.0, 0.0, 1, 0.0)
        ' The lift grows with tilt in either direction, but more when VScroll is positive. VScroll
        ' 30 gives 0.333 + 0.167 + 0.2 = 0.7, while −30 gives 0.333 − 0.167 + 0.2 ≈ 0.367.
        GlPrimary.Translate(0, (Math.Abs(VScroll) / 90) + (VScroll / 180) + 0.2, 0.9)
        GlPrimary.Rotate(VScroll, 1.0F, 0.0F, 0.0F)
        GlPrimary.Rotate(HScroll, 0.0F, 0.0F, 1.0F)

        ' Lists are called back to back without their own push/pop, so each figure list must leave
        ' the matrix exactly as it found it.
        GlPrimary.CallList(1)
        GlPrimary.CallList(2)
        GlPrimary.CallList(3)
        GlPrimary.CallList(4)
        GlPrimary.CallList(5)
        GlPrimary.CallList(6)
        GlPrimary.CallList(7)
        GlPrimary.CallList(8)

        ' Lists 9–12 are replayed only when HexMode is not −1. Calling a list number that was
        ' never defined has no effect in OpenGL.
        If HexMode > -1 Then
            GlPrimary.CallList(9)
            GlPrimary.CallList(10)
            GlPrimary.CallList(11)
            GlPrimary.CallList(12)
        End If

        GlPrimary.PopMatrix()
        ' Requests a new WPF render of the control so the frame is shown.
        View.InvalidateVisual()

    End Sub


    ''' <summary>
    ''' Records one figure into display list ListNum using relative translations only. Every offset
    ''' is later undone in reverse, so the net transform is zero: the Z moves sum to 0, and the (c,
    ''' s) offsets cancel pairwise.
    ''' </summary>
    Public Sub DrawBoy(ByVal obj As Long, ByVal X As Integer, ByVal Y As Integer, ByVal O As Integer, ByVal col As Integer, ByVal ListNum As Integer, ByVal mk As Integer)

        On Error Resume Next

        GlPrimary.NewList(ListNum, OpenGL.GL_COMPILE)

        Dim c, s, r1, r2 As Double

        ' Each facing step is 11.25 degrees, so 32 steps make a full turn. O 8 gives c = 0 and s =
        ' 1.
        c = Math.Cos(O * 11.25 * Math.PI / 180)
        s = Math.Sin(O * 11.25 * Math.PI / 180)

        ' Square mode centres on 22 at 1/6 unit per step. Other modes centre on 32 and scale by a
        ' further 5/7. X 28 gives r1 = 1 in square mode, and X 39 gives 7/6 × 5/7 ≈ 0.83
        ' otherwise. Larger Y gives a lower GL y.
        Select Case HexMode
            Case -1
                r1 = ((22 - X) * -1) / 6
                r2 = (22 - Y) / 6
            Case Else
                r1 = ((32 - X) * -1) / 6 * 5 / 7
                r2 = (32 - Y) / 6 * 5 / 7
        End Select

        GlPrimary.Translate(r1, r2, 0)

        ' Starts at floor level, 3 units below the origin. The first element is offset 0.25
        ' against the (c, s) axis so that the pair straddles the position.
        GlPrimary.Translate(-0.25 * c, -0.25 * s, -3)
        ' Marked figures get colour 1 and unmarked ones colour 2 for these base pieces. The same
        ' test repeats for the second pair.
        If mk = 1 Then DDDSetColor(1) Else DDDSetColor(2)
        GlPrimary.Cylinder(obj, 0.175, 0.125, 0.125, 16, 16)
        GlPrimary.Translate(-0.125 * s, 0.125 * c, 0)
        GlPrimary.Cylinder(obj, 0.175, 0.125, 0.125, 16, 16)
        GlPrimary.Translate(0.125 * s, -0.125 * c, 0)

        GlPrimary.Translate(0, 0, 0.125)
        DDDSetColor(col)
        GlPrimary.Cylinder(obj, 0.125, 0.125, 0.0625, 16, 16)
        GlPrimary.Translate(0, 0, 0.0625)
        ' Two equal cylinders stand 0.5 apart along the (c, s) axis, one of them drawn after the
        ' sideways shift below.
        GlPrimary.Cylinder(obj, 0.16, 0.16, 1, 16, 16)
        GlPrimary.Translate(0.5 * c, 0.5 * s, 0)
        GlPrimary.Cylinder(obj, 0.16, 0.16, 1, 16, 16)
        GlPrimary.Translate(0, 0, -0.0625)
        GlPrimary.Cylinder(obj, 0.125, 0.125, 0.0625, 16, 16)

        GlPrimary.Translate(0, 0, -0.125)
        If mk = 1 Then DDDSetColor(1) Else DDDSetColor(2)
        GlPrimary.Cylinder(obj, 0.175, 0.125, 0.125, 16, 16)
        GlPrimary.Translate(-0.125 * s, 0.125 * c, 0)
        GlPrimary.Cylinder(obj, 0.175, 0.125, 0.125, 16, 16)
        GlPrimary.Translate(0.125 * s, -0.125 * c, 0)
        ' This returns to the midpoint between the two columns and raises Z to the top of them,
        ' ready for the body stack.
        GlPrimary.Translate(-0.25 * c, -0.25 * s, 1.1875)

        DDDSetColor(col)
        GlPrimary.Cylinder(obj, 0.4, 0.35, 0.5625, 16, 16)
        GlPrimary.Translate(0, 0, 0.5625)
        GlPrimary.Cylinder(obj, 0.35, 0.375, 0.6875, 16, 16)
        GlPrimary.Translate(0, 0, 0.6875)
        ' When marked, the top ring of the body changes to colour 1. Unmarked figures keep the
        ' body colour.
        If mk = 1 Then DDDSetColor(1)
        GlPrimary.Cylinder(obj, 0.375, 0.1875, 0.1875, 16, 16)
        GlPrimary.Translate(0, 0, 0.4375)

        DDDSetColor(8)
        GlPrimary.Sphere(obj, 0.2825, 16, 16)
        GlPrimary.Translate(0, 0, 0.1)
        GlPrimary.Sphere(obj, 0.26, 16, 16)

        DDDSetColor(34)
        ' A small colour-34 sphere is offset 0.3 perpendicular to the (c, s) axis, then the shift
        ' is undone.
        GlPrimary.Translate(-0.3 * s, 0.3 * c, -0.1)
        GlPrimary.Sphere(obj, 0.09, 16, 16)
        GlPrimary.Translate(0.3 * s, -0.3 * c, 0)

        ' Side pieces are placed ±0.42 along the (c, s) axis, each a cylinder capped by spheres at
        ' both ends.
        GlPrimary.Translate(-0.42 * c, -0.42 * s, -1.125)
        GlPrimary.Sphere(obj, 0.09, 16, 16)
        DDDSetColor(col)
        GlPrimary.Cylinder(obj, 0.09, 0.09, 0.625, 16, 16)
        GlPrimary.Translate(0, 0, 0.625)
        GlPrimary.Sphere(obj, 0.09, 16, 16)
        GlPrimary.Translate(0.84 * c, 0.84 * s, 0)
        GlPrimary.Sphere(obj, 0.09, 16, 16)
        GlPrimary.Translate(0, 0, -0.625)
        GlPrimary.Cylinder(obj, 0.09, 0.09, 0.625, 16, 16)
        DDDSetColor(8)
        GlPrimary.Sphere(obj, 0.09, 16, 16)
        GlPrimary.Translate(-0.42 * c, -0.42 * s, 0)

        GlPrimary.Translate(-0.36 * s, 0.36 * c, 0)
        DDDSetColor(9)
        GlPrimary.Cylinder(obj, 0.04, 0.04, 0.625, 16, 16)
        GlPrimary.Translate(0.36 * s, -0.36 * c, 1.25)

        ' This undoes the initial placement, so the list's net translation is zero.
        GlPrimary.Translate(-r1, -r2, 0.0)
        GlPrimary.EndList()

    End Sub


    ''' <summary>
    ''' Builds the second figure type into display list ListNum, with the same placement rules and
    ''' the same net-zero translations as DrawBoy. Its legs use fixed colour 7, and its body is a
    ''' wide flared cone with a colour-9 band.
    ''' </summary>
    Public Sub DDDGirl(ByVal obj As Long, ByVal X As Integer, ByVal Y As Integer, ByVal O As Integer, ByVal col As Integer, ByVal ListNum As Integer, ByVal mk As Integer)

        On Error Resume Next

        GlPrimary.NewList(ListNum, OpenGL.GL_COMPILE)

        Dim c, s, r1, r2 As Double

        c = Math.Cos(O * 11.25 * Math.PI / 180)
        s = Math.Sin(O * 11.25 * Math.PI / 180)

        Select Case HexMode
            Case -1
                r1 = ((22 - X) * -1) / 6
                r2 = (22 - Y) / 6
            Case Else
                r1 = ((32 - X) * -1) / 6 * 5 / 7
                r2 = (32 - Y) / 6 * 5 / 7
        End Select

        GlPrimary.Translate(r1, r2, 0)
        GlPrimary.Translate(-0.25 * c, -0.25 * s, -3)

        If mk = 1 Then DDDSetColor(1) Else DDDSetColor(2)
        GlPrimary.Cylinder(obj, 0.175, 0.125, 0.125, 16, 16)
        GlPrimary.Translate(-0.125 * s, 0.125 * c, 0)
        GlPrimary.Cylinder(obj, 0.175, 0.125, 0.125, 16, 16)
        GlPrimary.Translate(0.125 * s, -0.125 * c, 0)

        ' Unlike DrawBoy, the leg cylinders here are always colour 7 rather than col.
        GlPrimary.Translate(0, 0, 0.125)
        DDDSetColor(7)
        GlPrimary.Cylinder(obj, 0.11, 0.125, 0.75, 16, 16)
        GlPrimary.Translate(0.5 * c, 0.5 * s, 0)
        GlPrimary.Cylinder(obj, 0.11, 0.125, 0.75, 16, 16)

        GlPrimary.Translate(0, 0, -0.125)
        If mk = 1 Then DDDSetColor(1) Else DDDSetColor(2)
        GlPrimary.Cylinder(obj, 0.175, 0.125, 0.125, 16, 16)
        GlPrimary.Translate(-0.125 * s, 0.125 * c, 0)
        GlPrimary.Cylinder(obj, 0.175, 0.125, 0.125, 16, 16)
        GlPrimary.Translate(0.125 * s, -0.125 * c, 0)
        GlPrimary.Translate(-0.25 * c, -0.25 * s, 0.875)

        DDDSetColor(col)
        ' The base radius is 0.5625 and the top 0.25, giving a cone that narrows upward over 0.875
        ' units.
        GlPrimary.Cylinder(obj, 0.5625, 0.25, 0.875, 16, 16)
        GlPrimary.Translate(0, 0, 0.875)
        GlPrimary.Cylinder(obj, 0.25, 0.35, 0.5, 16, 16)
        DDDSetColor(9)
        GlPrimary.Cylinder(obj, 0.3, 0.3, 0.1, 16, 16)
        DDDSetColor(col)
        GlPrimary.Translate(0, 0, 0.5)
        GlPrimary.Cylinder(obj, 0.35, 0.35, 0.125, 16, 16)
        GlPrimary.Translate(0, 0, 0.125)
        If mk = 1 Then DDDSetColor(1)
        GlPrimary.Cylinder(obj, 0.35, 0.09, 0.25, 16, 16)
        GlPrimary.Translate(0, 0, 0.375)

        DDDSetColor(7)
        GlPrimary.Sphere(obj, 0.25, 16, 16)
        DDDSetColor(9)
        GlPrimary.Translate(0, 0, 0.2)
        GlPrimary.Sphere(obj, 0.225, 16, 16)
        ' The second colour-9 sphere is shifted 0.1125 along (s, −c) and lowered, then the shift
        ' is partly reversed on the way down.
        GlPrimary.Translate(0.1125 * s, -0.1125 * c, -0.1)
        GlPrimary.Sphere(obj, 0.225, 16, 16)
        GlPrimary.Translate(-0.1125 * s, 0.1125 * c, -0.1)

        DDDSetColor(8)
        GlPrimary.Translate(-0.25 * s, 0.25 * c, 0)
        GlPrimary.Sphere(obj, 0.0875, 16, 16)
        GlPrimary.Translate(0.25 * s, -0.25 * c, 0)

        ' Side pieces are 0.36 from the centre line, closer than DrawBoy's 0.42, with cylinders
        ' 0.53 long.
        GlPrimary.Translate(-0.36 * c, -0.36 * s, -1)
        GlPrimary.Sphere(obj, 0.075, 16, 16)
        DDDSetColor(7)
        GlPrimary.Cylinder(obj, 0.075, 0.075, 0.53, 16, 16)
        GlPrimary.Translate(0, 0, 0.53)
        GlPrimary.Sphere(obj, 0.075, 16, 16)
        GlPrimary.Translate(0.72 * c, 0.72 * s, 0)
        GlPrimary.Sphere(obj, 0.075, 16, 16)
        GlPrimary.Translate(0, 0, -0.53)
        GlPrimary.Cylinder(obj, 0.075, 0.075, 0.53, 16, 16)
        DDDSetColor(8)
        GlPrimary.Sphere(obj, 0.075, 16, 16)
        GlPrimary.Translate(-0.36 * c, -0.36 * s, 1.25)

        ' This restores the translation from before the list, as required by the back-to-back
        ' CallList sequence in DDDDraw.
        GlPrimary.Translate(-r1, -r2, 0.0)
        GlPrimary.EndList()

    End Sub


    ''' <summary>
    ''' Sets the current OpenGL colour from a small palette index. An index not listed, such as 3 or
    ''' 20, leaves the previous colour active. Colours 0 and 2 share the same grey.
    ''' </summary>
    Public Sub DDDSetColor(ByVal col As Integer)

        Select Case col
            Case 1 : GlPrimary.Color(0.95, 0.95, 0.95, 1)
            Case 0, 2 : GlPrimary.Color(0.7, 0.7, 0.7, 1)
            Case 7 : GlPrimary.Color(1.0, 0.7, 0.7, 1)
            Case 8 : GlPrimary.Color(1.0, 0.85, 0.85, 1)
            Case 9 : GlPrimary.Color(0.3, 0.3, 0.3, 1)
            Case 21 : GlPrimary.Color(1, 0.5, 0.65, 1)
            Case 22 : GlPrimary.Color(0.5, 0.69, 1, 1)
            Case 23 : GlPrimary.Color(0.25, 0.88, 0.75, 1)
            Case 24 : GlPrimary.Color(1, 0.94, 0.65, 1)
            ' Indices 25 to 28 use alpha 0.88 instead of 1.
            Case 25 : GlPrimary.Color(1, 0.69, 0.89, 0.88)
            Case 26 : GlPrimary.Color(0.75, 1, 0.84, 0.88)
            Case 27 : GlPrimary.Color(0.64, 0.82, 1, 0.88)
            Case 28 : GlPrimary.Color(1, 1, 0.88, 0.88)
            Case 29 : GlPrimary.Color(0.44, 0.75, 0.81, 1)
            Case 30 : GlPrimary.Color(0.69, 0.69, 0.87, 1)
            Case 31 : GlPrimary.Color(0.94, 0.5, 0.88, 1)
            Case 32 : GlPrimary.Color(0.94, 0.65, 0.59, 1)
            Case 33 : GlPrimary.Color(0.75, 0.0, 0.75, 1)
            Case 34 : GlPrimary.Color(0.75, 0.5, 0.5, 1)
            Case 35 : GlPrimary.Color(0.63, 0.63, 0.75, 1)
            Case 36 : GlPrimary.Color(1.0, 0.75, 0.75, 1)
        End Select

    End Sub


    ''' <summary>
    ''' Holds an ID, a tag and display text so that lists can show and sort entries while keeping
    ''' their ID and tag.
    ''' </summary>
    Public Class ListItem
        Implements IComparable(Of ListItem)
        Public ListItemID As Integer
        Public ListItemTag As String
        Public ListItemNme As String

        Public Sub New(ID As Integer, Tag As String, Text As String)
            Me.ListItemID = ID
            Me.ListItemTag = Tag
            Me.ListItemNme = Text
        End Sub

        ''' <summary>
        ''' List controls that call ToString display the name, not the type name.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Me.ListItemNme
        End Function

        ''' <summary>
        ''' Sort() orders the items A-Z by ListItemNme, ignoring case.
        ''' </summary>
        Public Function CompareTo(other As ListItem) As Integer Implements IComparable(Of ListItem).CompareTo
            ' A Nothing argument makes other.ListItemNme throw.
            Return String.Compare(Me.ListItemNme, other.ListItemNme, True)
        End Function
    End Class

End Module


Public Class LastDate

    ''' <summary>
    ''' Returns the directory's last write time. A missing directory, or any exception, returns one
    ''' fixed fallback instead.
    ''' </summary>
    Public Shared Function GetLastDate(path As String) As DateTime
        Try
            If Directory.Exists(path) Then
                Dim lastWrite As DateTime = _
                    Directory.GetLastWriteTime(path)
                Return lastWrite
            End If
        Catch ex As Exception
            ' The fallback string is converted implicitly to DateTime. Its day and month are
            ' equal, so the culture's date order does not matter.
            Return "01/01/2000"
        End Try
        Return "01/01/2000"
    End Function

End Class


Public Class BaseFile

    ''' <summary>
    ''' Returns the whole file as one string. A missing file, or any read error, returns the same
    ''' short fallback string instead.
    ''' </summary>
    Public Shared Function ReadBaseFile(ByVal Path As String) As String
'- Reads the external checkers mapping file

        Try
            If My.Computer.FileSystem.FileExists(Path) Then

                ' The Using block disposes the reader even when ReadToEnd throws.
                Dim sr As StreamReader = New StreamReader(Path)

                Using sr
                    Return sr.ReadToEnd()
                End Using

            Else
                Return "11"
            End If
        Catch ex As Exception
            Return "11"
        End Try

    End Function


    ''' <summary>
    ''' Overwrites ToCheckers.txt with txt and returns True. It returns False when the existence
    ''' check fails or writing throws.
    ''' </summary>
    Public Shared Function ChangeBaseFile(ByVal txt As String) As Boolean
'- Maps checkers to base files

        Try
            ' The existence check uses crtdir, while the write below targets the application base
            ' directory.
            If My.Computer.FileSystem.FileExists(crtdir & "ToCheckers.txt") Then

                Dim p As String = AppDomain.CurrentDomain.BaseDirectory & "ToCheckers.txt"
                ' By default StreamWriter truncates an existing file instead of appending.
                Dim sw As StreamWriter = New StreamWriter(p)

                Using sw
                    sw.Write(txt)
                End Using

                Return True

            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try

    End Function

End Class


Module ExtensionMethods

    ''' <summary>
    ''' A no-op target that lets Refresh queue a dispatcher call that does nothing.
    ''' </summary>
    Public Sub EmptyMethod()
    End Sub

    ''' <summary>
    ''' When called on the UI thread, Invoke waits until the dispatcher reaches this Render-priority
    ''' item. Pending work of equal or higher priority, such as a queued render, runs first, so
    ''' changes appear on screen before a long loop continues.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub Refresh(ByVal uiElement As System.Windows.UIElement)
        uiElement.Dispatcher.Invoke(DispatcherPriority.Render, New System.Action(AddressOf EmptyMethod))
    End Sub

End Module
