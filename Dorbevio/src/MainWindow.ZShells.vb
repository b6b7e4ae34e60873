' Splits the eight pieces into two groups of four across a chosen plane and works out which stored
' formation each group forms, reading formations from a Formations table through OleDb. ZShells
' sorts the pieces by their VLeft/VTop coordinates and fills the Z and M shell and position
' arrays. It then calls ZFindForm once for each group and unpacks the returned string into
' ZForm/MForm, ZFlip/MFlip and ZArr/MArr. ZShadow overwrites piece coordinates from stored
' formations for a few formation, plane and flip combinations. ZSetLabs then refreshes the rest of
' the window according to ZMode. LastPlne carries the previously used plane from one call to the
' next.
Imports SharpGL
Imports SharpGL.SceneGraph
Imports SharpGL.SceneGraph.Assets
Imports SharpGL.SceneGraph.Primitives
Imports System.Media
Imports System.Windows.Threading
Imports System.Speech.Synthesis
Imports SXML = System.Xml.Serialization
Imports SIO = System.IO
Imports SFC = System.Globalization
Imports System.Media.SystemSounds
Imports System.Windows.Forms.Cursor

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Returns False, with a beep, when the pieces do not split four and four or when either half
    ''' matches no formation; otherwise it returns True after updating the labels.
    ''' </summary>
    Public Function ZShells(ByVal ZInd As Integer) As Boolean
        ' Any runtime error resumes at the following statement, so a failed step leaves its
        ' variables at their earlier values.
        On Error GoTo ZIErr

        ' ZShadow runs before classification only when the plane changes and SquForm is 190, so
        ' the new split sees the repositioned coordinates.
        If ZInd = LastPlne Then
        Else
            If LastPlne <> ZInd Then
                Select Case SquForm
                    Case 190
                        ZShadow(SquForm, ZInd)
                End Select
            End If
        End If
        LastPlne = ZInd

        ZFormLabel.Content = ""
        MFormLabel.Content = ""

        Dim ZCnt, ZC As Integer
        Dim ZCtl(8) As Boolean
        Dim ZStr As String = ""

        ' Each case adds 150 to a coordinate and compares it with a midpoint. For example, VTop
        ' 2400 gives 2550 > 2500, so in plane 1 that piece joins the Z group. Plane 3 splits along
        ' a diagonal by comparing the sum with 5000, and plane 4 compares VLeft with VTop, where
        ' the two +150 terms cancel. Any other ZInd leaves ZCnt at 0 and fails the check below.
        Select Case ZInd
            Case 1
                For ZC = 1 To 8
                    If VTop(ZC) + 150 > 2500 Then
                        ZCtl(ZC) = True
                        ZCnt += 1
                    End If
                Next
            Case 2
                For ZC = 1 To 8
                    If VLeft(ZC) + 150 > 2500 Then
                        ZCtl(ZC) = True
                        ZCnt += 1
                    End If
                Next
            Case 3
                For ZC = 1 To 8
                    If VLeft(ZC) + 150 + VTop(ZC) + 150 > 5000 Then
                        ZCtl(ZC) = True
                        ZCnt += 1
                    End If
                Next
            Case 4
                For ZC = 1 To 8
                    If VLeft(ZC) + 150 < VTop(ZC) + 150 Then
                        ZCtl(ZC) = True
                        ZCnt += 1
                    End If
                Next
        End Select

        ' Exactly four pieces must fall on the Z side, which leaves four for the M side.
        If ZCnt <> 4 Then
            VBeep(1)
            Return False
        End If

        ' Each piece goes to exactly one half. Its shell number (VTag divided by 100 and
        ' truncated, so 312 gives 3) and its index go into that half's arrays, and the other
        ' half's entries are zeroed. This is what lets ZFindForm's ZShell/MShell > 0 tests pick
        ' out one half.
        For ZC = 1 To 8
            If ZCtl(ZC) = True Then
                ZShell(ZC) = Int(VTag(ZC) / 100)
                MShell(ZC) = 0
                ZPos(ZC) = ZC
                MPos(ZC) = 0
            Else
                MShell(ZC) = Int(VTag(ZC) / 100)
                ZShell(ZC) = 0
                MPos(ZC) = ZC
                ZPos(ZC) = 0
            End If
        Next

        ' The result holds the formation ID in characters 1-3, the flip digit in 4, the
        ' arrangement number in 5-7 and the name from 8 on. An empty result becomes "000", so the
        ' ID reads as 0 and the failure branch runs.
        ZStr = ZFindForm(1)

        If ZStr = "" Then ZStr = "000"
        ZForm = Mid(ZStr, 1, 3)

        If ZForm = 0 Then
            VBeep(0)
            ZReset()
            Return False
        End If
        ZEnd = ZForm

        ZFlip = Mid(ZStr, 4, 1)
        ZArr = Mid(ZStr, 5, 3)
        ZFormLabel.Content = Mid(ZStr, 8) & " (" & ZFlip & ")"

        ZStr = ZFindForm(2)

        If ZStr = "" Then ZStr = "000"
        MForm = Mid(ZStr, 1, 3)

        If MForm = 0 Then
            VBeep(0)
            ZReset()
            Return False
        End If
        MEnd = MForm

        MFlip = Mid(ZStr, 4, 1)
        MArr = Mid(ZStr, 5, 3)
        MFormLabel.Content = Mid(ZStr, 8) & " (" & MFlip & ")"

        ' For the pairing of 351 with 352, in either half order, a successful ZShadow repositions
        ' the pieces and ends the formation through ZReset and ZEndForm, which skips ZSetLabs.
        If ZForm = 352 Or ZForm = 351 Then
            If ZForm + MForm = 703 Then
                If ZShadow(ZForm, ZInd) = True Then
                    ZReset()
                    ZEndForm()
                    Return True
                End If
            End If
        End If

        ZSetLabs()

        Return True

' Resumes at the statement after the one that raised the error.
ZIErr:
        Resume Next
    End Function

    ''' <summary>
    ''' Builds a key from the formation, the plane and a flip digit. Matching cases set Zs (the
    ''' formation to copy), Cnt (the quarter turns), ZInd (an eight-digit piece mask) and optionally
    ''' OffID/ZOff for a second formation. An unmatched key leaves Zs at 0, so the function returns
    ''' False without moving any piece.
    ''' </summary>
    Private Function ZShadow(FormID As Integer, Plne As Integer) As Boolean

        Dim ZAdp As OleDb.OleDbDataAdapter
        Dim ZDts As DataSet
        Dim Zs, Cnt, OffID, OffCnt, ZC As Integer
        Dim ZInd As String = ""
        Dim ZOff As String = ""
        Dim ZStr, ZSql As String
        Dim MoveDigit As Integer
        Dim ZDat As String


        ' Formations below 340 take the flip digit from Flipped and the rest from ZFlip. For
        ' example, FormID 190, plane 2 and Flipped 0 give "190-2-0".
        ZStr = Format(FormID, "000") & "-" & Plne & "-"

        If FormID < 340 Then
            ZStr = ZStr & Flipped
        Else
            ZStr = ZStr & ZFlip
        End If

        Select Case ZStr
            Case "190-1-1"
                Zs = 27
                Cnt = 1
                ZInd = "67000054"
                OffID = 26
                OffCnt = 1
                ZOff = "00813200"
            Case "190-1-3"
                Zs = 26
                Cnt = 1
                ZInd = "00457600"
                OffID = 27
                OffCnt = 1
                ZOff = "23000018"
            Case "190-2-0"
                Zs = 26
                Cnt = 0
                ZInd = "00813200"
                OffID = 27
                OffCnt = 0
                ZOff = "67000054"
            Case "190-2-2"
                Zs = 27
                Cnt = 0
                ZInd = "23000018"
                OffID = 26
                OffCnt = 0
                ZOff = "00457600"
            Case "352-2-1"
                Zs = 190
                Cnt = 3
                ZInd = "12345678"
            Case "352-2-3"
                Zs = 190
                Cnt = 1
                ZInd = "12345678"
            Case "351-2-1"
                Zs = 190
                Cnt = 1
                ZInd = "12345678"
            Case "351-2-3"
                Zs = 190
                Cnt = 3
                ZInd = "12345678"
        End Select

        If Zs = 0 Then Return False

        ZDts = New DataSet

        ZSql = "SELECT * FROM Formations WHERE FormID=" & Zs & ";"
        ZAdp = New OleDb.OleDbDataAdapter(ZSql, Connection)
        ZAdp.Fill(ZDts, "Forms")

        ' Piece ZC moves only when the ZC-th mask digit is nonzero. Its coordinates come from
        ' column ZC of the row, with characters 1-4 as left and 5-8 as top, rotated Cnt quarter
        ' turns within a 4400 span. For example, data "10002000" with Cnt 1 gives VLeft 2000 and
        ' VTop 3400.
        For ZC = 1 To 8
            MoveDigit = Mid(ZInd, ZC, 1)
            If MoveDigit > 0 Then
                ZDat = ZDts.Tables("Forms").Rows(0).Item(ZC).ToString
                Select Case Cnt
                    Case 0
                        VLeft(ZC) = Mid(ZDat, 1, 4)
                        VTop(ZC) = Mid(ZDat, 5, 4)
                    Case 1
                        VLeft(ZC) = Mid(ZDat, 5, 4)
                        VTop(ZC) = 4400 - Val(Mid(ZDat, 1, 4))
                    Case 2
                        VLeft(ZC) = 4400 - Val(Mid(ZDat, 1, 4))
                        VTop(ZC) = 4400 - Val(Mid(ZDat, 5, 4))
                    Case 3
                        VLeft(ZC) = 4400 - Val(Mid(ZDat, 5, 4))
                        VTop(ZC) = Mid(ZDat, 1, 4)
                End Select
            End If
        Next

        ' The table is cleared before the refill so that Rows(0) is the second formation's row.
        ' Only Cnt 0 and 1 are handled here, and every case that sets OffID uses one of those.
        If OffID > 0 Then
            ZSql = "SELECT * FROM Formations WHERE FormID=" & OffID & ";"
            ZAdp = New OleDb.OleDbDataAdapter(ZSql, Connection)
            ZDts.Tables("Forms").Clear()
            ZAdp.Fill(ZDts, "Forms")
            For ZC = 1 To 8
                MoveDigit = Mid(ZOff, ZC, 1)
                If MoveDigit > 0 Then
                    ZDat = ZDts.Tables("Forms").Rows(0).Item(ZC).ToString
                    Select Case Cnt
                        Case 0
                            VLeft(ZC) = Mid(ZDat, 1, 4)
                            VTop(ZC) = Mid(ZDat, 5, 4)
                        Case 1
                            VLeft(ZC) = Mid(ZDat, 5, 4)
                            VTop(ZC) = 4400 - Val(Mid(ZDat, 1, 4))
                    End Select
                End If
            Next
        End If

        Repaint()

        Return True

    End Function

    ''' <summary>
    ''' Searches the formations with Asym = 0 for a row whose slots hold four pieces of the
    ''' requested half. MMode 1 uses the Z pieces and MMode 2 the M pieces, and each matched slot is
    ''' recorded in ZPos or MPos. The first pass uses the stored orientation (FFlip 0) and the
    ''' second a flipped one (FFlip 1). Returns "" when neither pass matches or when the
    ''' opposite-slot check below fails.
    ''' </summary>
    Private Function ZFindForm(MMode As Integer) As String

        Dim IArr(8), SlotTop(8) As Integer
        Dim DArr(8), SlotLeft(8) As Integer
        Dim FArr, FSts, FFlip, SArr, TArr, TPos, ZTmp As Integer
        Dim ZStr As String = ""
        Dim ZDat As String
        Dim DStr(8) As String
        Dim DCtl(8) As Boolean
        Dim ZAdp As OleDb.OleDbDataAdapter
        Dim ZDts As DataSet
        Dim ZSql As String = ""

        ZDts = New DataSet

        On Error GoTo ZFErr

        ZSql = "SELECT * FROM Formations WHERE Asym = 0;"
        ZAdp = New OleDb.OleDbDataAdapter(ZSql, Connection)
        ZAdp.Fill(ZDts, "Forms")

        While True

            For FArr = 0 To ZDts.Tables("Forms").Rows.Count - 1

                FSts = ZDts.Tables("Forms").Rows(FArr).Item(0)

                For TArr = 1 To 8
                    DStr(TArr) = ""
                    IArr(TArr) = 0
                Next

                TPos = 0

                For TArr = 1 To 8

                    ' A row with no match in slots 1 to 5 is skipped, since the three remaining
                    ' slots cannot reach four matches.
                    If TArr = 6 And TPos = 0 Then GoTo ZFNxt0

                    ZDat = ZDts.Tables("Forms").Rows(FArr).Item(TArr).ToString

                    ' Characters 9-10 hold the slot direction. The flipped pass maps left to top
                    ' and top to 4400 minus left, and turns the direction by 8 modulo 32, so 28
                    ' becomes 4.
                    DArr(TArr) = Mid(ZDat, 9, 2)

                    Select Case FFlip
                        Case 0
                            SlotLeft(TArr) = Mid(ZDat, 1, 4)
                            SlotTop(TArr) = Mid(ZDat, 5, 4)
                        Case 1
                            SlotLeft(TArr) = Mid(ZDat, 5, 4)
                            SlotTop(TArr) = 5000 - CInt(Mid(ZDat, 1, 4)) - 600
                            DArr(TArr) = DArr(TArr) + 8
                            If DArr(TArr) > 31 Then DArr(TArr) = DArr(TArr) - 32
                    End Select

                    ' A piece matches when its position equals the slot's and its direction equals
                    ' the last two characters of VTag. The first VTag character is stored for the
                    ' slot, and column 22 is kept in ZStr. The jump to ZFNxt1 lets each slot take
                    ' at most one piece.
                    For SArr = 1 To 8

                        Select Case MMode
                            Case 1
                                If ZShell(SArr) > 0 Then
                                    If SlotLeft(TArr) = VLeft(SArr) And SlotTop(TArr) = VTop(SArr) Then
                                        If DArr(TArr) = Right(VTag(SArr), 2) Then
                                            TPos = TPos + 1
                                            IArr(SArr) = TArr
                                            ZPos(SArr) = TArr
                                            DStr(TArr) = Mid(VTag(SArr), 1, 1)
                                            ZStr = ZDts.Tables("Forms").Rows(FArr).Item(22).ToString
                                            GoTo ZFNxt1
                                        End If
                                    End If
                                End If
                            Case 2
                                If MShell(SArr) > 0 Then
                                    If SlotLeft(TArr) = VLeft(SArr) And SlotTop(TArr) = VTop(SArr) Then
                                        If DArr(TArr) = Right(VTag(SArr), 2) Then
                                            TPos = TPos + 1
                                            IArr(SArr) = TArr
                                            MPos(SArr) = TArr
                                            DStr(TArr) = Mid(VTag(SArr), 1, 1)
                                            ZStr = ZDts.Tables("Forms").Rows(FArr).Item(22).ToString
                                            GoTo ZFNxt1
                                        End If
                                    End If
                                End If
                        End Select

                    Next

ZFNxt1:
                Next

                ' Four matches end the search, with FSts, FFlip, DStr and ZStr left from this row.
                If TPos = 4 Then
                    GoTo ZFound
                End If

ZFNxt0:
            Next

            If FFlip = 0 Then
                FFlip = 1
            Else
                Exit While
            End If

        End While

        Return ""

ZFound:
        ' Each filled slot copies its character to the slot four places on, wrapping past 8, so
        ' slot 6 copies to 2. DCtl marks the copies so they are not copied again, and an already
        ' filled target returns "".
        ZTmp = 0

        For TArr = 1 To 8

            If DCtl(TArr) = False Then
                If DStr(TArr) <> "" Then
                    ZTmp = TArr + 4

                    If ZTmp > 8 Then ZTmp = ZTmp - 8

                    If DStr(ZTmp) <> "" Then Return ""

                    DStr(ZTmp) = DStr(TArr)
                    DCtl(ZTmp) = True
                End If
            End If

        Next

        DStr(0) = ""
        For TArr = 1 To 8
            DStr(0) = DStr(0) & DStr(TArr)
        Next

        ' If the eight-character pattern equals GetArrTag(n), the arrangement number is the
        ' position, from 1 to 6, of digit n in column 22's string. For example, "415…" with n = 1
        ' gives 2, so these results stay below 10.
        For TArr = 1 To 8
            If DStr(0) = GetArrTag(TArr) Then
                For TPos = 1 To 6
                    If Mid(ZStr, TPos, 1) = TArr Then
                        ZTmp = TPos
                        GoTo ZFZTmp
                    End If
                Next
            End If
        Next
        ' Otherwise, 1 and 2 are swapped in the copied slots only, and YGet looks up the
        ' arrangement number for that pattern.
        DStr(0) = ""

        For TArr = 1 To 8

            If DCtl(TArr) Then
                Select Case DStr(TArr)
                    Case "1"
                        DStr(TArr) = "2"
                    Case "2"
                        DStr(TArr) = "1"
                End Select
            End If

            DStr(0) = DStr(0) & DStr(TArr)

        Next

        ZTmp = YGet(FSts, DStr(0), 0)

ZFZTmp:
        ' The name joins two 20-character fields from GetFormName, each trimmed, with a space
        ' between them.
        ZSql = GetFormName(FSts, False)
        ZSql = Trim(Mid(ZSql, 1, 20)) & " " & Trim(Mid(ZSql, 21, 20))

        ' For example, FSts 190, FFlip 1 and ZTmp 2 give "1901002" followed by the name, the
        ' layout that ZShells unpacks.
        Return Format(FSts, "000") & FFlip & Format(ZTmp, "000") & ZSql

ZFErr:
        Resume Next

    End Function

    ''' <summary>
    ''' Main mode changes nothing. ZRot and MRot refresh the panels from the Z or M half, and CSpl
    ''' unblocks the panel and opens view 6. An arrangement number below 10 (one found by pattern
    ''' position in ZFindForm) takes the ZActives path, and any other takes the YRegNme path.
    ''' </summary>
    Private Sub ZSetLabs()

        On Error Resume Next

        Select Case ZMode
            Case CallMode.Main
            Case CallMode.ZRot
                Select Case ZArr
                    Case Is < 10
                        ZActives(False)
                        YOpen(4)
                        YRegLab.Content = ""
                    Case Else
                        YOpen(5)
                        YRegNme(ZArr, 2)
                        YCode()
                End Select

                GetActives(ZForm)
                Call SyncALabs()

                YCalls(ZForm)
                ReviseArr(ZForm, True)
                ActCode = GetActCode(ZForm)

                ListCalls(ZForm)
            Case CallMode.MRot
                Select Case MArr
                    Case Is < 10
                        ZActives(True)
                        YOpen(4)
                        YRegLab.Content = ""
                    Case Else
                        YOpen(5)
                        YRegNme(MArr, 2)
                        YCode()
                End Select

                GetActives(MForm)
                Call SyncALabs()

                YCalls(MForm)
                ReviseArr(MForm, True)
                ActCode = GetActCode(MForm)

                ListCalls(MForm)
            Case CallMode.CSpl
                YBlock = False
                YOpen(6)
                YRegLab.Content = ""

                ListCalls(0)
        End Select

    End Sub

    ''' <summary>
    ''' Loads the row of the Z or M formation, chosen by Mirror, and fills ActTag and NameLab from
    ''' it.
    ''' </summary>
    Private Sub ZActives(Mirror As Boolean)

        Dim ZTmp As String = ""
        Dim ZDts As DataSet
        Dim ZAdp As OleDb.OleDbDataAdapter
        Dim ZSql As String
        Dim ZFrm, FrmArr, ZAct As Integer

        ZDts = New DataSet

        On Error GoTo ZAErr

        If Mirror = False Then
            ZFrm = ZForm
            FrmArr = ZArr
        Else
            ZFrm = MForm
            FrmArr = MArr
        End If

        ZSql = "SELECT * FROM Formations WHERE FormID=" & ZFrm & ";"
        ZAdp = New OleDb.OleDbDataAdapter(ZSql, Connection)
        ZAdp.Fill(ZDts, "Forms")

        ' All twelve tags are cleared, so the appends to ActTag(11) and ActTag(12) below start
        ' empty.
        For ZAct = 1 To 12
            ActTag(ZAct) = ""
        Next

        ' Columns 9-18 fill ActTag 1-10, and columns 19 and 20 fill NameLab 5 and 6; a zero value
        ' leaves an entry empty or 0.
        For ZAct = 9 To 18
            ZTmp = ZDts.Tables("Forms").Rows(0).Item(ZAct).ToString
            If Val(ZTmp) <> 0 Then ActTag(ZAct - 8) = ZTmp
        Next

        NameLab(5) = 0
        ZTmp = ZDts.Tables("Forms").Rows(0).Item(19).ToString
        If Val(ZTmp) <> 0 Then NameLab(5) = ZTmp
        NameLab(6) = 0
        ZTmp = ZDts.Tables("Forms").Rows(0).Item(20).ToString
        If Val(ZTmp) <> 0 Then NameLab(6) = ZTmp

        ' Only arrangement numbers below 10 parse column 22 into six ArrC digits and set NameLab
        ' 1-4 from the GetArrTag pattern of the selected digit. Otherwise NameLab 1-4 keep their
        ' earlier values.
        If FrmArr < 10 Then
            SelArr = FrmArr
            SetFasrLabs("R")

            ZTmp = ZDts.Tables("Forms").Rows(0).Item(22).ToString

            For ZAct = 1 To 6
                ArrC(ZAct) = Mid(ZTmp, ZAct, 1)
            Next

            ZTmp = GetArrTag(ArrC(SelArr))

            For ZAct = 1 To 4
                NameLab(ZAct) = Mid(ZTmp, ZAct, 1)
            Next
        End If

        ' ActTag(11) and ActTag(12) collect the indexes of NameLab 1-4 that equal 1 and 2. For
        ' example, 1, 2, 2, 1 gives "14" and "23".
        For ZAct = 1 To 4
            Select Case NameLab(ZAct)
                Case 1
                    ActTag(11) = ActTag(11) & ZAct
                Case 2
                    ActTag(12) = ActTag(12) & ZAct
            End Select
        Next

        Exit Sub

ZAErr:
        Resume Next

    End Sub

End Class
