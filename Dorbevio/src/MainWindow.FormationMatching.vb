' Works out which stored formation, if any, the eight current entries ExFrames(273, 1..8, x / y /
' facing) form, by comparing them with rows of the Formations table. It also provides helpers for
' that search. FindForm picks candidate rows by keys built from the current entries over six
' passes. The passes alternate between the stored frame and a quarter-turned one and widen the
' position tolerance as they go. It filters rows through FindFormExceptions, which reads
' GetCtEnds, and returns a key made of the formation ID and the matched column digits. As side
' results it sets FlipCode and OrientTolerance, and GetRoll later reads OrientTolerance and the
' ExFrames history to build RollCode. Every member runs under an On Error handler that resumes, so
' a failed lookup or conversion carries on instead of raising.
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Windows

Imports System.Speech.Synthesis


Partial Public Class MainWindow

    Inherits Window



    ''' <summary>
    ''' Returns "" with FlipCode -1 when nothing fits. Otherwise it returns a three-digit formation
    ''' ID plus four digits, with FlipCode 0 for the stored frame or 1 for the turned one. A nonzero
    ''' EndID is first tested on its own across all six passes, and if it never fits the search
    ''' reruns with no target. The StartID row itself is never returned, and its SGroup narrows the
    ''' later passes.
    ''' </summary>
    Private Function FindForm(ByVal StartID As Int32, ByVal IsRoll As Boolean, ByVal EndID As Int32, ByVal AsCpl As Boolean, ByVal TCode As Int32) As String

        Dim NewKey As String = ""
        Dim TempStr1 As String = ""
        Dim TempStr2 As String = ""
        Dim TempStr3 As String = ""
        Dim TempStr4 As String = ""

        Dim SqlComm As String = ""
        Dim SqlParams As New List(Of Object)
        Dim StoredX() As Int32
        ' The arrays here are sized 0 to 8 and used from index 1, one slot per current entry or
        ' per stored position column.
        ReDim StoredX(8)
        Dim MatchedTo() As Int32
        Dim IsMatched() As Boolean
        Dim IsClaimed() As Boolean
        Dim MatchInd As Int32
        Dim Count1 As Int32
        Dim IndCtr As Int32
        Dim IndeX As Int32
        Dim GotInd As Boolean
        Dim TempStr5 As String
        Dim TempInt9 As Int32
        ReDim MatchedTo(8)
        Dim StoredY() As Int32
        ReDim StoredY(8)
        ReDim IsMatched(8)
        ReDim IsClaimed(8)
        Dim IndArr() As Int32
        ReDim IndArr(8)
        Dim NewForms As New List(Of String)
        Dim ComparePart As String
        Dim StartKey As String = ""
        Dim ZCodes() As Int32
        ReDim ZCodes(8)
        Dim StoredFace() As Int32
        ReDim StoredFace(8)
        Dim StartZ3 As String = ""
        Dim SearchID As Int32
        Dim GetNew As Int32
        Dim FieldInd As Int32
        Dim Tolerance1 As Int32
        Dim Tolerance2 As Int32
        Dim RowFGroup As Int32
        Dim TempInt18 As Int32
        Dim StartSGroup As Int32
        Dim IsExcept As Boolean
        Dim CtEndID As Int32
        Dim CurInd As Int32
        Dim FormInd As Int32

        Dim CtDat As New DataSet
        Dim SqlSrc As String = ""

        Dim IsTurned As Boolean

        On Error GoTo Err_Perform

        ' Only the size of EndID matters, so a negative target is treated the same as the positive
        ' one.
        If EndID < 0 Then EndID = EndID * -1

        ' A fourth ActCode character of "1" turns on the exception filter whenever there is a
        ' start formation but no target.
        If Mid(ActCode, 4, 1) = "1" And StartID > 0 And EndID = 0 Then AsCpl = True

        ' With CrtMode 11 or no start, StartSGroup stays 0, so passes 3 to 6 filter on the facing
        ' key alone.
        If StartID > 0 And CrtMode <> 11 Then

            SqlSrc = "SELECT SGroup, FGroup, CtSplitForm FROM Formations WHERE FormID = ?;"
            Dim CtAdap As New OleDbDataAdapter(SqlSrc, Connection)
            CtAdap.SelectCommand.Parameters.AddWithValue("?", StartID)
            CtAdap.Fill(CtDat, "Forms")
            StartSGroup = CtDat.Tables("Forms").Rows(0).Item(0)
        Else
            StartSGroup = 0
        End If


SearchLoop:

        ' IsTurned starts False and flips from pass 2 on, so odd passes compare the formation as
        ' stored and even passes in a quarter-turned frame. Passes 1-2 match exactly, 3-4 within
        ' 300 and 5-6 within 600.
        For SearchID = 1 To 6
            If SearchID > 1 Then
                Select Case IsTurned
                    Case True
                        IsTurned = False
                    Case False
                        IsTurned = True
                End Select
            End If

            Select Case SearchID
                Case 3, 4
                    Tolerance1 = 300
                    Tolerance2 = 600
                Case 5, 6
                    Tolerance1 = 600
                    Tolerance2 = 1200
            End Select

            Select Case SearchID
                Case 1, 2

                    NewForms.Clear()

                    For Count1 = 1 To 8

                        If IsTurned Then
                            TempInt9 = ExFrames(273, Count1, 2) - 8
                            If TempInt9 < 0 Then TempInt9 = TempInt9 + 32
                            ' The turned frame maps (x, y, facing) to ((4400 - y) / 100, x / 100,
                            ' facing - 8 wrapped on 32). For example, x 1250, y 3000, facing 4
                            ' gives "14", "12", "28", and with index 3 the string is "1412283".
                            ' The unturned frame gives "1230043".
                            TempStr1 = Format(Int((4400 - ExFrames(273, Count1, 1)) / 100), "00") & Format(Int(ExFrames(273, Count1, 0) / 100), "00") & Format(TempInt9, "00")
                        Else
                            TempInt9 = ExFrames(273, Count1, 2)
                            TempStr1 = Format(Int(ExFrames(273, Count1, 0) / 100), "00") & Format(Int(ExFrames(273, Count1, 1) / 100), "00") & Format(TempInt9, "00")
                        End If

                        ' The entry index becomes the seventh character, so it can be recovered
                        ' after sorting.
                        NewForms.Add(TempStr1 & CStr(Count1))
                    Next
                    ' Sorting these fixed-width strings orders the entries by x band, then y band,
                    ' then facing. This makes the keys independent of which index holds which
                    ' position.
                    NewForms.Sort()
                    TempStr2 = ""

                    For Count1 = 0 To 7
                        ' TempStr3 is never cleared between passes 1 and 2. Afterwards it holds 16
                        ' index digits: the first eight in unturned sort order and the next eight
                        ' in turned order, which are read back as ZCodes.
                        TempStr3 = TempStr3 & Mid(NewForms.Item(Count1), 7, 1)

                        If Count1 < 4 Then
                            ' Key1 is built from the first four sorted entries, each as x band + y
                            ' band + facing in three digits. For example, "1230043" gives 12 + 30
                            ' + 4 = 46, written "046".
                            TempInt9 = CInt(Mid(NewForms.Item(Count1), 1, 2)) + CInt(Mid(NewForms.Item(Count1), 3, 2)) + CInt(Mid(NewForms.Item(Count1), 5, 2))
                            TempStr2 = TempStr2 & Format(TempInt9, "000")

                            ' The facings of the first four sorted entries (eight characters) are
                            ' kept per frame. They serve as the Key2 value in the tolerant passes
                            ' 3 to 6.
                            Select Case IsTurned
                                Case False
                                    TempStr4 = TempStr4 & Mid(NewForms.Item(Count1), 5, 2)
                                Case True
                                    StartZ3 = StartZ3 & Mid(NewForms.Item(Count1), 5, 2)
                            End Select

                        End If
                    Next

                    ' A fixed target skips the key query and the AsCpl override below, because
                    ' GetSplit is reached directly.
                    If EndID > 0 Then
                        SqlComm = "SELECT * FROM Formations WHERE FormID = ?;"
                        SqlParams = New List(Of Object) From {EndID}
                        GoTo GetSplit
                    Else
                        SqlComm = "SELECT * FROM Formations WHERE Key1 = ?;"
                        SqlParams = New List(Of Object) From {TempStr2}
                    End If
                Case Else

                    If EndID > 0 Then
                        SqlComm = "SELECT * FROM Formations WHERE FormID = ?;"
                        SqlParams = New List(Of Object) From {EndID}
                        GoTo GetSplit
                    Else

                        Select Case IsTurned
                            Case False
                                StartKey = TempStr4
                            Case True
                                StartKey = StartZ3
                        End Select


                        ' StartSGroup 0 matches on the facing key alone, 2 and 10 on the group
                        ' alone, and any other value on both.
                        Select Case StartSGroup
                            Case 0
                                ComparePart = "Key2 = ?;"
                                SqlParams = New List(Of Object) From {StartKey}
                            Case 2, 10
                                ComparePart = "SGroup = ?;"
                                SqlParams = New List(Of Object) From {CStr(StartSGroup)}
                            Case Else
                                ComparePart = "SGroup = ? AND Key2 = ?;"
                                SqlParams = New List(Of Object) From {CStr(StartSGroup), StartKey}
                        End Select

                        SqlComm = "SELECT * FROM Formations WHERE " & ComparePart
                    End If
            End Select

            ' In AsCpl or CPMode every formation is fetched in FGroup order, which discards
            ' whatever key filter was chosen above.
            If AsCpl Or CPMode Then
                SqlComm = "SELECT * FROM Formations ORDER BY FGroup;"
                SqlParams.Clear()
            End If

GetSplit:


            CtDat = New DataSet

            Dim NewAdap As New OleDbDataAdapter(SqlComm, Connection)
            ' OleDb binds "?" placeholders by position, so SqlParams must stay in the same order
            ' as the placeholders in SqlComm.
            For Each SqlParam As Object In SqlParams
                NewAdap.SelectCommand.Parameters.AddWithValue("?", SqlParam)
            Next

            NewAdap.Fill(CtDat, "Forms")

            ' An empty result moves straight on to the next pass.
            If CtDat.Tables("Forms").Rows.Count = 0 Then
            Else


                For IndeX = 0 To CtDat.Tables(0).Rows.Count - 1

                    ' Columns are read by position: Item(0) as the formation ID, Items 1 to 8 as
                    ' position strings, and Item(29) as the group.
                    CtEndID = CInt(CtDat.Tables("Forms").Rows(IndeX).Item(0))

                    If CPMode = True Then
                        If CPIsForm(CtEndID) = 0 Then
                            GoTo GetNextForm
                        End If
                    End If

                    ' When HexMode is -1, rows whose Item(29) exceeds 48 are rejected. In passes 1
                    ' and 2, or when there is a fixed target, such a row ends the whole pass
                    ' rather than just being skipped.
                    If HexMode = -1 Then
                        If CInt(CtDat.Tables("Forms").Rows(IndeX).Item(29)) > 48 Then
                            If SearchID < 3 Then
                                GoTo GetNextSplit
                            ElseIf EndID > 0 Then
                                GoTo GetNextSplit
                            Else
                                GoTo GetNextForm
                            End If
                        End If
                    End If


                    ' Matching the start formation is never a result. With a fixed target, that
                    ' also ends the pass.
                    If CtEndID = StartID Then
                        If EndID > 0 Then
                            GoTo GetNextSplit
                        End If
                        GoTo GetNextForm
                    ElseIf AsCpl And StartID > 0 And EndID = 0 Then

                        ' FindFormExceptions returns True for rows to reject under the current
                        ' ActCode and TCode.
                        IsExcept = FindFormExceptions(StartID, CtEndID, CInt(CtDat.Tables("Forms").Rows(IndeX).Item(29)), TCode)

                        If IsExcept Then GoTo GetNextForm
                    End If

                    If EndID = 0 Then
                        RowFGroup = CInt(CtDat.Tables("Forms").Rows(IndeX).Item(29))

                        ' With no target and a start of 26 or 27, TCode 1 keeps only rows in
                        ' groups 7, 8, 11 or 15. Any other TCode rejects 26 and 27 as results.
                        Select Case StartID

                            Case 26, 27
                                Select Case TCode
                                    Case 1
                                        Select Case RowFGroup
                                            Case 7, 8, 11, 15
                                            Case Else : GoTo GetNextForm
                                        End Select
                                    Case Else
                                        If CtEndID = 26 Or CtEndID = 27 Then GoTo GetNextForm
                                End Select
                        End Select

                        ' These rules apply only to open searches. IDs 181 and 182 are never
                        ' returned, and a roll from 26 or 28 may not end in 27 or 29.
                        If CtEndID = 181 Or CtEndID = 182 Then GoTo GetNextForm
                        If IsRoll Then
                            If StartID = 26 Or StartID = 28 Then
                                If CtEndID = 27 Or CtEndID = 29 Then GoTo GetNextForm
                            End If
                        End If
                    End If


                    NewForms.Clear()

                    For TempInt9 = 1 To 8

                        ' Each position string holds x in characters 1 to 4, y in 5 to 8 and the
                        ' facing in 9 to 10.
                        TempStr5 = CtDat.Tables("Forms").Rows(IndeX).Item(TempInt9).ToString
                        Select Case IsTurned
                            Case False

                                StoredFace(TempInt9) = CInt(Mid(TempStr5, 9, 2))
                                StoredX(TempInt9) = CInt(Mid(TempStr5, 1, 4))
                                StoredY(TempInt9) = CInt(Mid(TempStr5, 5, 4))

                                ComparePart = Format(Int(StoredX(TempInt9) / 100), "00") & Format(Int(StoredY(TempInt9) / 100), "00")

                            Case True
                                ' This turns the stored position into the current frame: facing +
                                ' 8 wrapped on 32, X = stored y, Y = 4400 - stored x. For example,
                                ' "1200300004" becomes facing 12, X 3000, Y 3200.
                                StoredFace(TempInt9) = CInt(Mid(TempStr5, 9, 2)) + 8
                                If StoredFace(TempInt9) > 31 Then StoredFace(TempInt9) = StoredFace(TempInt9) - 32
                                StoredX(TempInt9) = CInt(Mid(TempStr5, 5, 4))
                                StoredY(TempInt9) = 5000 - CInt(Mid(TempStr5, 1, 4)) - 600


                                ' This works out to stored x band then stored y band, the same
                                ' order the turned current entries were sorted by. So, when a
                                ' formation fits, sorted position k refers to the same spot on
                                ' both sides.
                                ComparePart = Format(Int((4400 - StoredY(TempInt9)) / 100), "00") & Format(Int(StoredX(TempInt9) / 100), "00")

                        End Select

                        NewForms.Add(ComparePart + CStr(TempInt9))
                    Next
                    NewForms.Sort()

                    For TempInt9 = 0 To 7
                        ' IndArr(k) is the stored column index at sorted position k, read from the
                        ' fifth character because the row-side strings carry no facing.
                        IndArr(TempInt9 + 1) = CInt(Mid(NewForms.Item(TempInt9), 5, 1))
                    Next TempInt9

                    ' The exact comparison runs only while Tolerance1 is 0, which covers passes 1
                    ' and 2. Tolerant passes go straight to ChangeTol.
                    If Tolerance1 > 0 Then
                    Else

                        OrientTolerance = False

                        For Count1 = 1 To 8
                            IsMatched(Count1) = False
                            MatchedTo(Count1) = 0
                            IsClaimed(Count1) = False
                        Next Count1

                        ' Current entries 1 to 4 each take the first unclaimed column with equal x
                        ' and y and a facing within 3. Each match also claims the column four
                        ' further on, so only four matches are needed.
                        For Count1 = 1 To 4

                            For IndCtr = 1 To 8

                                If IsClaimed(IndCtr) Then
                                Else

                                    TempInt9 = Math.Abs(ExFrames(273, Count1, 2) - StoredFace(IndCtr))

                                    ' The facing difference is measured on a 32-step circle, so it
                                    ' must be 0 to 3 or 29 to 31. For example, 30 against 1 gives
                                    ' 29 and is accepted as three steps apart.
                                    If TempInt9 < 4 Or TempInt9 > 28 Then
                                        If ExFrames(273, Count1, 0) = StoredX(IndCtr) Then
                                            If ExFrames(273, Count1, 1) = StoredY(IndCtr) Then

                                                IsMatched(Count1) = True
                                                MatchedTo(Count1) = IndCtr
                                                IsClaimed(IndCtr) = True

                                                ' The partner column wraps at 8. For example, a
                                                ' match on column 6 also claims column 2.
                                                GetNew = IndCtr + 4
                                                If GetNew > 8 Then GetNew = GetNew - 8

                                                IsClaimed(GetNew) = True

                                                If TempInt9 <> 0 Then
                                                    OrientTolerance = True
                                                End If

                                                GoTo GetOut1
                                            End If
                                        End If
                                    End If
                                End If
                            Next

                            If IsMatched(Count1) = False Then
                                ' A single unmatched entry abandons the rest of this pass's rows,
                                ' not only this row.
                                GoTo GetNextSplit
                            End If
GetOut1:
                        Next

                        MatchInd = 0

                        For Count1 = 1 To 8
                            If IsMatched(Count1) Then
                                MatchInd = MatchInd + 1
                            End If
                        Next

                        ' Reaching this point means all four entries matched, because any miss has
                        ' already left the loop.
                        If MatchInd = 4 Then
                            GoTo FoundFits
                        End If
                        If SearchID < 3 Then
                            GoTo GetNextSplit
                        End If

                    End If

ChangeTol:

                    ' The first attempt pairs entries by sorted position only. If that does not
                    ' place all eight, the second attempt lets each entry try every unclaimed
                    ' column in sorted order.
                    GotInd = True

                    Do
                        OrientTolerance = False

                        For Count1 = 1 To 8
                            IsMatched(Count1) = False
                            MatchedTo(Count1) = 0
                            IsClaimed(Count1) = False
                        Next Count1

                        ' ZCodes(k) is the current entry at sorted position k, taken from the half
                        ' of TempStr3 that matches the frame.
                        Select Case IsTurned
                            Case False

                                For Count1 = 1 To 8
                                    ZCodes(Count1) = CInt(Mid(TempStr3, Count1, 1))
                                Next Count1
                            Case True

                                For Count1 = 1 To 8
                                    ZCodes(Count1) = CInt(Mid(TempStr3, Count1 + 8, 1))
                                Next Count1

                        End Select


                        For Count1 = 1 To 8

                            CurInd = ZCodes(Count1)

                            ' The box grows in steps of 100 up to Tolerance1. For example, 300
                            ' tries 100, 200 and 300, while 600 tries 400, 500 and 600.
                            For TempInt18 = Tolerance1 - 200 To Tolerance1 Step 100

                                For FieldInd = 1 To 8
                                    If GotInd Then
                                        FormInd = IndArr(Count1)
                                        ' Setting the loop variable to 8 makes the inner loop run
                                        ' once, on the paired column only.
                                        FieldInd = 8
                                    Else
                                        FormInd = IndArr(FieldInd)
                                        If IsClaimed(FormInd) Then GoTo MissEnd
                                    End If


                                    TempInt9 = Math.Abs(ExFrames(273, CurInd, 2) - StoredFace(FormInd))

                                    If TempInt9 < 4 Or TempInt9 > 28 Then
                                        If ExFrames(273, CurInd, 0) >= StoredX(FormInd) - TempInt18 And ExFrames(273, CurInd, 0) <= StoredX(FormInd) + TempInt18 Then
                                            If ExFrames(273, CurInd, 1) >= StoredY(FormInd) - TempInt18 And ExFrames(273, CurInd, 1) <= StoredY(FormInd) + TempInt18 Then
                                                If TempInt18 > 0 Then
                                                    ' The summed distance must also stay within
                                                    ' Tolerance2. For example, offsets 250 and 250 pass
                                                    ' the 300 box with a sum of 500 against 600, while
                                                    ' 300 and 350 only fit in pass 5 (sum 650 against
                                                    ' 1200).
                                                    If Math.Abs(ExFrames(273, CurInd, 0) - StoredX(FormInd)) + Math.Abs(ExFrames(273, CurInd, 1) - StoredY(FormInd)) > Tolerance2 Then GoTo MissEnd
                                                End If

                                                IsMatched(CurInd) = True
                                                MatchedTo(CurInd) = FormInd
                                                IsClaimed(FormInd) = True

                                                If TempInt9 <> 0 Then OrientTolerance = True

                                                GoTo GetMirror

                                            End If
                                        End If
                                    End If

MissEnd:

                                Next
                            Next

                            ' Only the second attempt rejects on a miss. In the first attempt,
                            ' unmatched entries are left for the retry.
                            If GotInd = False And IsMatched(CurInd) = False Then

                                If EndID > 0 Then
                                    GoTo GetNextSplit
                                Else
                                    GoTo GetNextForm
                                End If

                            End If
GetMirror:
                        Next

                        MatchInd = 0

                        For Count1 = 1 To 8
                            If IsMatched(Count1) Then
                                MatchInd = MatchInd + 1
                            End If
                        Next

                        ' All eight entries placed means a fit. After a failed first attempt, the
                        ' loop runs once more in open mode.
                        If MatchInd = 8 Then
                            GoTo FoundFits
                        ElseIf GotInd Then
                            GotInd = False
                        Else
                            Exit Do
                        End If
                    Loop

                    ' A fixed target yields a single row, so a row that does not fit ends the
                    ' pass.
                    If EndID > 0 Then GoTo GetNextSplit

GetNextForm:

                Next

            End If
GetNextSplit:
        Next

        ' When the fixed target never fit, the six passes restart as an open search from the
        ' stored frame with exact matching.
        If EndID > 0 Then
            EndID = 0
            IsTurned = False
            Tolerance1 = 0
            Tolerance2 = 600
            TempStr4 = ""
            StartZ3 = ""
            GoTo SearchLoop
        End If
NoFits:

        ' FlipCode -1 tells callers that no formation was found.
        FlipCode = -1
        FindForm = ""
        Exit Function

FoundFits:

        ' An exact match in ordinary CrtMode reports "0000" in place of the mapping. For example,
        ' ID 42 gives "0420000", while a tolerant match with MatchedTo 3, 7, 1, 5 gives "0423715".
        If Tolerance1 = 0 And CrtMode <> 11 And CrtMode <> 13 Then NewKey = "0000"

        If Tolerance1 <> 0 Or CrtMode = 11 Or CrtMode = 13 Then

            For Count1 = 1 To 4
                NewKey = NewKey & CStr(MatchedTo(Count1))
            Next
        End If

        NewKey = Format(CtEndID, "000") & NewKey

        ' The frame the match was found in is reported through FlipCode, 0 for stored and 1 for
        ' turned.
        Select Case IsTurned
            Case False
                FlipCode = 0
            Case True
                FlipCode = 1
        End Select

        FindForm = NewKey

        Exit Function
Err_Perform:
        ' Any runtime error continues at the next statement. An empty lookup of the start
        ' formation leaves StartSGroup at 0.
        Resume Next
    End Function

    ''' <summary>
    ''' True means the candidate EndID must be rejected. Only ActCode characters 2 to 4 equal to
    ''' "001", or a second character of "3", apply any rule; every other code accepts.
    ''' </summary>
    Private Function FindFormExceptions(ByVal StartID As Int32, ByVal EndID As Int32, ByVal EndGroup As Int32, ByVal TCode As Int32) As Boolean

        On Error Resume Next

        Select Case Mid(ActCode, 2, 3)
            Case "001"
                Select Case EndID
                    Case 2, 3, 206, 207, 277, 278
                        Return False
                    Case Else
                        Select Case EndGroup
                            Case 1, 2, 4, 5, 8, 9, 11, 12, 13, 14, 15, 17, 18
                                Return True
                        End Select
                End Select
            Case Else
                Select Case Mid(ActCode, 2, 1)
                    Case "3"
                        ' Characters 10 to 12 of GetCtEnds are the zero-padded CtSplitForm value
                        ' of the row.
                        Dim StartCt As Int32 = CInt(Mid(GetCtEnds(StartID, 3), 10, 3))
                        Dim EndCt As Int32 = CInt(Mid(GetCtEnds(EndID, 3), 10, 3))

                        ' End values outside 5, 25, 67, 95, 7, 8, 165 and 166 are rejected, and
                        ' TCode 0 accepts the rest. Otherwise the values form two families, {7, 8,
                        ' 165, 166} and {5, 25, 67, 95}. A same-family pair is accepted only with
                        ' TCode 1, and a cross-family pair only without it.
                        Select Case EndCt
                            Case 5, 25, 67, 95, 7, 8, 165, 166
                                If TCode = 0 Then
                                    Return False
                                Else
                                    Select Case StartCt
                                        Case 7, 8, 165, 166
                                            Select Case EndCt
                                                Case 7, 8, 165, 166
                                                    If TCode <> 1 Then Return True
                                                Case 25, 67, 5, 95
                                                    If TCode = 1 Then Return True
                                            End Select
                                        Case 25, 67, 5, 95
                                            Select Case EndCt
                                                Case 25, 67, 5, 95
                                                    If TCode <> 1 Then Return True
                                                Case 7, 8, 165, 166
                                                    If TCode = 1 Then Return True
                                            End Select
                                    End Select
                                End If
                            Case Else : Return True
                        End Select

                End Select
        End Select

        Return False
    End Function

    ''' <summary>
    ''' Builds four three-character fields followed by the column CtEnd + 5 from the SELECT list.
    ''' The fields are Sd and Hd when FGroup is 1, or Ends and Cts otherwise, each padded on the
    ''' right, then EndSplitForm and CtSplitForm padded on the left.
    ''' </summary>
    Private Function GetCtEnds(ByVal FormID As Int32, ByVal CtEnd As Int32) As String

        Dim CtDat As New DataSet
        Dim SqlSrc As String = ""
        Dim Count1 As Int32
        GetCtEnds = ""

        On Error Resume Next

        SqlSrc = "SELECT FormID, FGroup, Hd, Sd, Cts, Ends, CtSplitForm, EndSplitForm, CtFormName, EndFormName FROM Formations WHERE FormID = ?;"

        Dim CtAdap As New OleDbDataAdapter(SqlSrc, Connection)
        CtAdap.SelectCommand.Parameters.AddWithValue("?", FormID)
        CtAdap.Fill(CtDat, "Form")

        If CInt(CtDat.Tables("Form").Rows(0).Item(1)) = 1 Then
            GetCtEnds = CtDat.Tables("Form").Rows(0).Item(3).ToString.PadRight(3) & CtDat.Tables("Form").Rows(0).Item(2).ToString.PadRight(3)
        Else
            GetCtEnds = CtDat.Tables("Form").Rows(0).Item(5).ToString.PadRight(3) & CtDat.Tables("Form").Rows(0).Item(4).ToString.PadRight(3)
        End If

        GetCtEnds = GetCtEnds & CtDat.Tables("Form").Rows(0).Item(7).ToString.PadLeft(3) & CtDat.Tables("Form").Rows(0).Item(6).ToString.PadLeft(3)
        GetCtEnds = GetCtEnds & CtDat.Tables("Form").Rows(0).Item(CtEnd + 5).ToString

        ' Spaces in the first 12 characters become zeros so the fields can be converted to
        ' numbers. For example, Sd "12", Hd "3", 7 and 25 give "120300007025".
        For Count1 = 1 To 12
            If Mid(GetCtEnds, Count1, 1) = " " Then Mid(GetCtEnds, Count1, 1) = "0"
        Next Count1

    End Function


    ''' <summary>
    ''' For each entry it returns one digit for the direction its facing last changed: 1 for an
    ''' increase, 2 for a decrease, 0 for none. The result is also stored in RollCode.
    ''' </summary>
    Public Function GetRoll() As String

        Dim BegVal() As Int32
        Dim MirrOrder() As Int32
        Dim ShapeOrder() As Int32
        Dim ZArr() As Int32
        Dim IndCt As Int32 = 8
        ReDim BegVal(12)
        ReDim MirrOrder(12)
        ReDim ShapeOrder(12)
        ReDim ZArr(12)
        GetRoll = ""

        On Error GoTo Err_Perform

        Dim Count1 As Int32
        Dim Offs1 As Int32
        Dim RunZ As Int32
        Dim TempInt As Int32

        For Count1 = 1 To 12
            BegVal(Count1) = Count1
        Next Count1

        ' HexMode 0 or 1 covers 12 entries. Above 1, the first eight entries come from CTIndices,
        ' and HexMode -1 keeps entries 1 to 8.
        Select Case HexMode
            Case 0, 1
                IndCt = 12
            Case Is > 1
                For RunZ = 1 To 8
                    BegVal(RunZ) = CTIndices(RunZ)
                Next
        End Select


        Dim PosiNow As Int32

        ' When FindForm needed facing tolerance, the scan starts four steps earlier in the
        ' history.
        Select Case OrientTolerance
            Case False : PosiNow = CallLen
            Case True : PosiNow = CallLen - 4
        End Select

        For Count1 = 1 To IndCt

            ZArr(Count1) = 0

            If BegVal(Count1) <> 0 Then

                For Offs1 = PosiNow To 1 Step -1

                    TempInt = ExFrames(Offs1, BegVal(Count1), 2) - ExFrames(Offs1 - 1, BegVal(Count1), 2)

                    ' The scan walks back from PosiNow and stops at the latest change within 12
                    ' steps either way, or beyond 20, which counts as a wrap. For example, 30 to 2
                    ' gives -28 and reads as an increase. Changes of 13 to 20 are skipped.
                    Select Case TempInt
                        Case Is < -20
                            ZArr(Count1) = 1
                            Exit For
                        Case 1 To 12
                            ZArr(Count1) = 1
                            Exit For
                        Case -12 To -1
                            ZArr(Count1) = 2
                            Exit For
                        Case Is > 20
                            ZArr(Count1) = 2
                            Exit For
                    End Select
                Next

            End If

            GetRoll = GetRoll & CStr(ZArr(Count1))
            ' Each digit is also placed at the slot that ShapeIds and MirrID give for its entry; a
            ' zero slot is ignored.
            If ShapeIds(BegVal(Count1)) > 0 Then ShapeOrder(ShapeIds(BegVal(Count1))) = ZArr(Count1)
            If MirrID(BegVal(Count1)) > 0 Then MirrOrder(MirrID(BegVal(Count1))) = ZArr(Count1)
        Next Count1

        ' Only HexMode -1 replaces the plain digits with the ShapeOrder sequence, and adds the
        ' MirrOrder sequence when ZMode is 1 to 3.
        If HexMode > -1 Then

            RollCode = GetRoll
            Exit Function
        Else

            GetRoll = ""

            For Count1 = 1 To IndCt
                GetRoll = GetRoll & CStr(ShapeOrder(BegVal(Count1)))
            Next Count1

            If ZMode > 0 And ZMode < 4 Then
                For Count1 = 1 To IndCt
                    GetRoll = GetRoll & CStr(MirrOrder(BegVal(Count1)))
                Next Count1
            End If
        End If

        RollCode = GetRoll
        Exit Function
Err_Perform:
        Resume Next
    End Function

    Public Sub SelectForm(ByVal FormID As Int32)

        On Error Resume Next

        Dim GroupID As Int32
        Dim Count1 As Int32

        Select Case HexMode
            Case -1
                ' GetFGroup is called with False only when HexMode is -1.
                GroupID = GetFGroup(FormID, False)
            Case Else
                GroupID = GetFGroup(FormID, True)
        End Select

        For Count1 = 0 To ComFGroups.Items.Count - 1
            If DirectCast(ComFGroups.Items.Item(Count1), ListItem).ListItemID = GroupID Then
                ' Immune stays True for exactly the moment SelectedIndex changes. If no item
                ' carries the group, the selection is left as it was.
                Immune = True
                ComFGroups.SelectedIndex = Count1
                Immune = False
                Exit For
            End If
        Next

        ' The form list is refreshed even when no matching group item was found.
        ListForms(GroupID, FormID, False)

    End Sub

End Class
