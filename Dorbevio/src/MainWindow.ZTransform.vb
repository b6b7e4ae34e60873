' ZTransform turns the current zone end state into a target layout. It builds a key from ZEnd,
' MEnd, ZPlane and ZFlip, maps that key to a Formations record and a quarter-turn rotation,
' rotates the eight stored positions on a 4400-unit square, and pairs each one with the nearest
' matching V entry in the same quadrant. When every slot gets a distinct entry, it fills ExFrames
' with a start frame, three interpolated frames and an end frame. It can record a move code built
' by ZSetMod, then resets the zone state and calls ExStart.
Imports System.Data.OleDb
Imports System.IO.Ports
Imports System.Windows.Threading
Imports System.IO.File
Imports System.Windows.Media.Animation
Imports System.Windows.Shapes
Imports System.Windows.Controls
Imports System.Windows
Imports System.Data.SqlClient
Imports System.Windows.Controls.Image
Imports SharpGL

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Returns False when the key has no mapping, when any slot finds no entry or two slots share
    ''' one, or when a runtime error occurs; returns True only after playback has been started.
    ''' </summary>
    Private Function ZTransform() As Boolean
        Dim TmpForm, TmpFlip As Integer
        Dim ZSQL As String
        Dim Dance As Boolean
        Dim myadapter As OleDbDataAdapter
        Dim CurDist As Integer
        Dim myds As DataSet
        ' Arrays are indexed 1 to 8; element 0 is never used.
        Dim XEnd(8), YEnd(8), sform(8) As Integer
        Dim DatFrm As String
        Dim z, arr, NewVal As Integer
        Dim Frm, Num, i As Integer
        Dim MoveCode As String
        Dim ZoneTxt As String
        Dim NewInd As Integer
        Dim WhichDance(8), SelDance(8) As Integer
        ' Any error, such as a missing Formations row or a non-numeric substring, jumps to FallOut
        ' and returns False.
        On Error GoTo FallOut
        ' The key has the form end-end-plane-parity. For example, ZEnd 99, MEnd 76, ZPlane 4 and
        ' ZFlip 3 give "099-076-4-1", which selects form 197 with rotation 0.
        ZoneTxt = Format(ZEnd, "000") & "-" & Format(MEnd, "000") & "-" & ZPlane & "-"
        ' Flips 0 and 2 reduce to parity 0, and flips 1 and 3 reduce to parity 1.
        Select Case ZFlip
            Case 0, 2
                ZoneTxt = ZoneTxt & "0"
            Case 1, 3
                ZoneTxt = ZoneTxt & "1"
        End Select
        Select Case ZoneTxt
            Case "099-076-4-1"
                TmpForm = 197
                TmpFlip = 0
            Case "076-099-4-1"
                TmpForm = 197
                TmpFlip = 2
            Case "075-100-4-0"
                TmpForm = 197
                TmpFlip = 1
            Case "100-075-4-0"
                TmpForm = 197
                TmpFlip = 3
            Case "153-156-1-0"
                TmpForm = 197
                TmpFlip = 3
            Case "153-156-2-1"
                TmpForm = 197
                TmpFlip = 0
            Case "156-153-1-0"
                TmpForm = 197
                TmpFlip = 1
            Case "156-153-2-1"
                TmpForm = 197
                TmpFlip = 2
            Case "155-154-1-0"
                TmpForm = 197
                TmpFlip = 1
            Case "155-154-2-1"
                TmpForm = 197
                TmpFlip = 2
            Case "154-155-1-0"
                TmpForm = 197
                TmpFlip = 3
            Case "154-155-2-1"
                TmpForm = 197
                TmpFlip = 0
            Case "114-116-3-1"
                TmpForm = 189
                TmpFlip = 1
            Case "114-116-4-0"
                TmpForm = 189
                TmpFlip = 2
            Case "116-114-3-1"
                TmpForm = 189
                TmpFlip = 3
            Case "116-114-4-0"
                TmpForm = 189
                TmpFlip = 0
            Case "113-115-3-0"
                TmpForm = 189
                TmpFlip = 2
            Case "113-115-4-1"
                TmpForm = 189
                TmpFlip = 3
            Case "115-113-3-0"
                TmpForm = 189
                TmpFlip = 0
            Case "115-113-4-1"
                TmpForm = 189
                TmpFlip = 1
            Case "064-065-1-0"
                TmpForm = 190
                TmpFlip = 0
            Case "064-065-1-1"
                TmpForm = 189
                TmpFlip = 1
            Case "064-065-2-0"
                TmpForm = 189
                TmpFlip = 0
            Case "064-065-2-1"
                TmpForm = 190
                TmpFlip = 1
            Case "065-064-1-0"
                TmpForm = 190
                TmpFlip = 2
            Case "065-064-1-1"
                TmpForm = 189
                TmpFlip = 3
            Case "065-064-2-0"
                TmpForm = 189
                TmpFlip = 2
            Case "065-064-2-1"
                TmpForm = 190
                TmpFlip = 3
            Case "046-049-1-0"
                TmpForm = 188
                TmpFlip = 0
            Case "046-049-1-1"
                TmpForm = 183
                TmpFlip = 1
            Case "046-049-2-0"
                TmpForm = 183
                TmpFlip = 2
            Case "046-049-2-1"
                TmpForm = 188
                TmpFlip = 1
            Case "049-046-1-0"
                TmpForm = 188
                TmpFlip = 2
            Case "049-046-1-1"
                TmpForm = 183
                TmpFlip = 3
            Case "049-046-2-0"
                TmpForm = 183
                TmpFlip = 0
            Case "049-046-2-1"
                TmpForm = 188
                TmpFlip = 3
            Case "026-027-1-0"
                TmpForm = 189
                TmpFlip = 0
            Case "026-027-1-1"
                TmpForm = 190
                TmpFlip = 3
            Case "026-027-2-0"
                TmpForm = 190
                TmpFlip = 0
            Case "026-027-2-1"
                TmpForm = 189
                TmpFlip = 2
            Case "027-026-1-0"
                TmpForm = 189
                TmpFlip = 2
            Case "027-026-1-1"
                TmpForm = 190
                TmpFlip = 1
            Case "027-026-2-0"
                TmpForm = 190
                TmpFlip = 2
            Case "027-026-2-1"
                TmpForm = 189
                TmpFlip = 3
            ' Cases with an empty body leave TmpForm at 0, so the next check returns False just as
            ' Case Else does.
            Case "005-025-1-0"
            Case "005-025-1-1"
                TmpForm = 188
                TmpFlip = 3
            Case "005-025-2-0"
                TmpForm = 188
                TmpFlip = 0
            Case "005-025-2-1"
            Case "025-005-1-0"
            Case "025-005-1-1"
                TmpForm = 188
                TmpFlip = 1
            Case "025-005-2-0"
                TmpForm = 188
                TmpFlip = 2
            Case "025-005-2-1"
            Case Else
        End Select
        If TmpForm = 0 Then Return False
        myds = New DataSet
        ' TmpForm always comes from the table above, so the query text holds only an integer.
        ZSQL = "SELECT * FROM Formations WHERE FormID = " & TmpForm & ";"
        myadapter = New OleDbDataAdapter(ZSQL, Connection)
        myadapter.Fill(myds, "Forms")
        For Frm = 1 To 8
            WhichDance(Frm) = 0
            SelDance(Frm) = 0
            NewInd = 0
            ' Columns 1 to 8 of the first row each hold a packed string: characters 1-4 are X, 5-8
            ' are Y, and 9-10 are a direction value.
            DatFrm = myds.Tables("Forms").Rows(0)(Frm).ToString
            sform(Frm) = CInt(Mid(DatFrm, 9, 2))
            ' The direction behaves as a 32-step circle, so each quarter turn adds 8, wrapped to
            ' 0-31. For example, with rotation 1, X=1000, Y=3000 and direction 28, the result is
            ' X=3000, Y=3400 and direction 4.
            Select Case TmpFlip
                Case 0
                    XEnd(Frm) = CInt(Mid(DatFrm, 1, 4))
                    YEnd(Frm) = CInt(Mid(DatFrm, 5, 4))
                Case 1
                    XEnd(Frm) = CInt(Mid(DatFrm, 5, 4))
                    YEnd(Frm) = 4400 - CInt(Mid(DatFrm, 1, 4))
                    sform(Frm) = sform(Frm) + 8
                    If sform(Frm) > 31 Then sform(Frm) = sform(Frm) - 32
                Case 2
                    XEnd(Frm) = 4400 - CInt(Mid(DatFrm, 1, 4))
                    YEnd(Frm) = 4400 - CInt(Mid(DatFrm, 5, 4))
                    sform(Frm) = sform(Frm) + 16
                    If sform(Frm) > 31 Then sform(Frm) = sform(Frm) - 32
                Case 3
                    XEnd(Frm) = 4400 - CInt(Mid(DatFrm, 5, 4))
                    YEnd(Frm) = CInt(Mid(DatFrm, 1, 4))
                    sform(Frm) = sform(Frm) + 24
                    If sform(Frm) > 31 Then sform(Frm) = sform(Frm) - 32
            End Select
            ' The quadrant is taken against the 2200 midline of the 4400 square: 1 is low X and
            ' low Y, 2 is high X, 3 is high Y, and 4 is both high.
            If XEnd(Frm) < 2200 And YEnd(Frm) < 2200 Then z = 1
            If XEnd(Frm) > 2200 And YEnd(Frm) < 2200 Then z = 2
            If XEnd(Frm) < 2200 And YEnd(Frm) > 2200 Then z = 3
            If XEnd(Frm) > 2200 And YEnd(Frm) > 2200 Then z = 4
            ' Only candidates whose Manhattan distance is under 1800 are accepted. If none
            ' qualifies, NewInd stays 0 and the transform fails below.
            CurDist = 1800
            For arr = 1 To 8
                ' A candidate must have the same direction, read from characters 3-4 of its tag,
                ' and sit in the same quadrant as the target.
                If CInt(Mid(VTag(arr), 3, 2)) = sform(Frm) Then
                    Select Case z
                        Case 1
                            If VLeft(arr) > 2200 Or VTop(arr) > 2200 Then GoTo NextArr
                        Case 2
                            If VLeft(arr) < 2200 Or VTop(arr) > 2200 Then GoTo NextArr
                        Case 3
                            If VLeft(arr) > 2200 Or VTop(arr) < 2200 Then GoTo NextArr
                        Case 4
                            If VLeft(arr) < 2200 Or VTop(arr) < 2200 Then GoTo NextArr
                    End Select
                    NewVal = Math.Abs(XEnd(Frm) - VLeft(arr)) +
                             Math.Abs(YEnd(Frm) - VTop(arr))
                    If NewVal < CurDist Then
                        CurDist = NewVal
                        NewInd = arr
                    End If
                End If
NextArr:
            Next
            WhichDance(Frm) = NewInd
        Next
        ' Each slot must be matched, and no two slots may pick the same V index. Otherwise, False
        ' is returned before any shared state is touched.
        For Frm = 1 To 8
            If WhichDance(Frm) = 0 Then
                Return False
            End If
            SelDance(Frm) = WhichDance(Frm)
            For i = 1 To 8
                If i <> Frm And SelDance(Frm) = WhichDance(i) Then
                    Return False
                End If
            Next
        Next
        ' ExClear runs only after validation succeeds, so a failed transform leaves the existing
        ' frames untouched.
        ExClear()
        For i = 1 To 8
            ExFrames(0, i, 0) = VLeft(WhichDance(i))
            ExFrames(0, i, 1) = VTop(WhichDance(i))
            ' The numeric tag packs two values: the hundreds and above give ExDancer, and the
            ' remainder gives the direction.
            ExDancer(i) = Int(VTag(WhichDance(i)) / 100)
            ExFrames(0, i, 2) = VTag(WhichDance(i)) - (ExDancer(i) * 100)
        Next
        For i = 1 To 8
            ' Dance becomes True if any target position differs from its start. Direction changes
            ' alone do not set it.
            If XEnd(i) <> ExFrames(0, i, 0) Then Dance = True
            ExFrames(4, i, 0) = XEnd(i)
            If YEnd(i) <> ExFrames(0, i, 1) Then Dance = True
            ExFrames(4, i, 1) = YEnd(i)
            ExFrames(4, i, 2) = sform(i)
        Next
        If Dance = True Then
            CallLen = 4
            ' Frames 1 to 3 step linearly toward frame 4 and keep the starting direction. Each
            ' step is truncated by Fix. For example, X from 1000 to 2000 gives steps of 250: 1250,
            ' 1500 and 1750, with 2000 in frame 4.
            For Num = 1 To 3
                For i = 1 To 8
                    ExFrames(Num, i, 2) = ExFrames(0, i, 2)
                    ExFrames(Num, i, 0) = ExFrames(Num - 1, i, 0) + _
                        Fix((ExFrames(4, i, 0) - ExFrames(0, i, 0)) / CallLen)
                    ExFrames(Num, i, 1) = ExFrames(Num - 1, i, 1) +
                        Fix((ExFrames(4, i, 1) - ExFrames(0, i, 1)) / CallLen)
                Next
            Next
        Else
            ' When nothing moves, CallLen 0 leaves only frames 0 and 4 meaningful.
            CallLen = 0
        End If
        UpdateVTags()
        ' ZSetMod runs before ZReset and before ZMode and Flipped are reassigned, so the code it
        ' records reflects the state in force before this transform.
        If MLoad = False And RMode = 0 Then
            MoveCode = ZSetMod()
            CrtBeats = 0
            CrtName = "[X]"
            WriteRoutine(999, MoveCode)
        End If
        ZReset()
        ZEnd = 0
        EndForm = TmpForm
        ' Flipped is set only after the move code is built, so the code's Flipped digit holds the
        ' earlier value.
        Flipped = TmpFlip
        SetFasrLabs("F")
        ZMode = 0
        CStep = 0
        Exec = 5
        ' Exec and CStep are set before ExStart, which begins playing the frames built above.
        ExStart()
        Return True
' Reached only through On Error; every failure returns False.
FallOut:
        Return False
    End Function
    ''' <summary>
    ''' Returns the first index from 1 to 8 whose tag starts with the two digits equal to ind, or 0
    ''' when there is none.
    ''' </summary>
    Private Function ZGetVTag(ind As Integer) As Integer
        Dim z As Integer
        On Error Resume Next
        For z = 1 To 8
            If CInt(Mid(VTag(z), 1, 2)) = ind Then
                Return z
            End If
        Next
        Return 0
    End Function
    ''' <summary>
    ''' Builds a fixed-order code string: a prefix, a count marker, ActCode, a four-digit value,
    ''' then the Z side's form, flip, arrangement, positions and shell digits followed by Flipped,
    ''' and then the same fields for the M side ending in "0".
    ''' </summary>
    Private Function ZSetMod() As String
        Dim MoveCode As String
        Dim z, Num As Integer
        Dim TmpCount As Integer
        Dim TmpXY, TmpF As String
        TmpXY = ""
        TmpF = ""
        MoveCode = ""
        ' Any failing step is skipped through Resume Next, and building continues with whatever
        ' has been appended so far.
        On Error GoTo L1
        ' A GSwap value other than 0 or 1 leaves the "Z" prefix out entirely.
        Select Case GSwap
            Case 0
                MoveCode = "Z" & ZMode & ZPlane & "F"
            Case 1
                MoveCode = "Z" & ZMode & ZPlane & "G"
        End Select
        Select Case ZMode
            Case 3, 4   'Backtrack, direct line
                MoveCode = MoveCode & "0"
            Case 0 To 2 'In Line, Phantom, Column
                TmpCount = 0
                ' ZMode 1 counts ZShell and ZMode 2 counts MShell. ZMode 0 maps to -1, counts
                ' nothing, and so always appends "0".
                Select Case ZMode - 1
                    Case 0
                        For Num = 1 To 8
                            If ZShell(Num) > 0 Then TmpCount = TmpCount + CInt(Mid(ZShell(Num), 1, 1))
                        Next
                    Case 1
                        For Num = 1 To 8
                            If MShell(Num) > 0 Then TmpCount = TmpCount + CInt(Mid(MShell(Num), 1, 1))
                        Next
                End Select
                ' The total adds up the first digit of each positive shell entry. Exactly 4 gives
                ' "B", exactly 8 gives "G", and any other total gives "0".
                Select Case TmpCount
                    Case 4
                        MoveCode = MoveCode & "B"
                    Case 8
                        MoveCode = MoveCode & "G"
                    Case Else
                        MoveCode = MoveCode & "0"
                End Select
        End Select
        MoveCode = MoveCode & ActCode
        Select Case ZMode
            Case 4
                ' For example, CMCall 12345 gives Int(12.345) = 12, written as "0012".
                MoveCode = MoveCode & Format(Int(CMCall / 1000), "0000")
            Case 0 To 3
                MoveCode = MoveCode & Format(SymCode, "0000")
        End Select
        MoveCode = MoveCode & Format(ZForm, "000") & ZFlip & Format(ZArr, "000")
        TmpF = ""
        TmpXY = ""
        For z = 1 To 8
            TmpF = TmpF & ZPos(z)
            ' Only positive shell entries add their second digit, so the length of this part
            ' varies with how many entries are set.
            If ZShell(z) > 0 Then TmpXY = TmpXY & Mid(ZShell(z).ToString, 2, 1)
        Next
        MoveCode = MoveCode & TmpF & TmpXY & Flipped
        MoveCode = MoveCode & Format(MForm, "000") & MFlip & Format(MArr, "000")
        TmpF = ""
        TmpXY = ""
        For z = 1 To 8
            TmpF = TmpF & MPos(z)
            If MShell(z) > 0 Then TmpXY = TmpXY & Mid(MShell(z).ToString, 2, 1)
        Next
        MoveCode = MoveCode & TmpF & TmpXY & "0"
        Return (MoveCode)
' Resume Next returns to the statement after the one that failed.
L1:
        Resume Next
    End Function
End Class
