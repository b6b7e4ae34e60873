' Builds and plays a turn for the hex routines from the current twelve dancer slots, which are
' shared fields. HexGetTurn saves VLeft, VTop, VTag and ExDancer, then rewrites the first eight
' slots by HexMode using CTIndices and database rows. It calls GetActives and GetTurn, and maps
' the frames that come back onto all twelve positions through ExFrames entries from index 100
' upward. It then starts playback with ExStart. HexSetState turns an arrangement code and the
' chosen boy and girl rotations into the six-character HexState string, which HexGetSequence later
' decodes, so HexSetState must run first.
Imports System.Data.OleDb

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Returns 0 when GetTurn refuses or the Z row gives no data, and returns the GetTurn code
    ''' unchanged when it is over 1000. Otherwise it returns 1 after starting execution. A runtime
    ''' error resumes at the statement after the one that failed.
    ''' </summary>
    Private Function HexCTGetTurn(ByVal id As Integer, ByVal FormID As Integer) As Integer
        Dim Rotat, X, Z, VertOff, DT As Integer
        Dim ActNames As String = ""
        Dim WhoDan As Integer
        ' For mode 5, this maps each of the twelve positions to the active slot (1 to 8) that
        ' plays it. Zero means that no active slot plays that position.
        Dim CSel(12) As Integer
        Dim CTSp As Integer
        Dim CTDn As Integer
        Dim SlotFacing As Integer
        ' The copies are needed because the first eight slots are overwritten below. The originals
        ' feed the remapping, the restore after a refused turn, and the frames of positions that
        ' stand still.
        Dim CTVLeft() As Integer = New Integer(12) {}
        Dim CTVTop() As Integer = New Integer(12) {}
        Dim CTVTag() As Integer = New Integer(12) {}
        Dim CTExDancer() As Integer = New Integer(12) {}
        Dim FrameNo As Integer
        Dim Ord As Integer
        Dim TCid As Integer
        Dim TId As Integer
        Dim ZFormTag As String = ""
        Dim CTFormsDs As DataSet = New DataSet
        Dim FormsDa As OleDbDataAdapter
        Dim sSql As String = ""
        Dim ZdatA As String = ""
        Dim SgData As String = ""

        On Error GoTo HError
        'Store original tag/left/top positions
        For i As Integer = 1 To 12
            CTVLeft(i) = VLeft(i)
            CTVTop(i) = VTop(i)
            CTVTag(i) = VTag(i)
            CTExDancer(i) = ExDancer(i)
        Next
        Select Case HexMode
            Case 2, 3                   'Random Places
                'Alter Dancer Lefts/Tops to represent directions
                For i As Integer = 1 To 8
                    ' Each active slot takes the saved data of position CTIndices(i), with both
                    ' coordinates lowered by 1000. ExDancer is the tag's hundreds part, so a tag
                    ' of 1207 gives 12.
                    VLeft(i) = CTVLeft(CTIndices(i)) - 1000
                    VTop(i) = CTVTop(CTIndices(i)) - 1000
                    VTag(i) = CTVTag(CTIndices(i))
                    ExDancer(i) = Int(CTVTag(CTIndices(i)) / 100)
                Next
            Case 4, 5                     'HexZForm
                ' Collects a name for each index from 3 to 20, skipping 16 to 19, where HexZCol
                ' equals 2. A space follows each name.
                For i As Integer = 3 To 20
                    If i < 16 Or i > 19 Then    'not an ending
                        If HexZCol(i) = 2 Then
                            ActNames = ActNames & HexGetActName("Z", i) & " "
                        End If
                    End If
                Next
                Select Case HexMode
                    Case 4              'Hex Z Forms
                        sSql = "SELECT FormID, ZCode " & _
                            "FROM HexForms " & _
                            "WHERE FormID = " & LastZHexForm & ";"
                        FormsDa = New OleDbDataAdapter(sSql, Connection)
                        FormsDa.Fill(CTFormsDs, "Forms")

                        If IsNothing(CTFormsDs.Tables("Forms").Rows(0).Item(1)) = True Then
                            Return 0
                        End If
                        ZdatA = CTFormsDs.Tables("Forms").Rows(0).Item(1).ToString
                        ' An empty ZCode returns 0 before any slot has been changed.
                        If Len(ZdatA) = 0 Then Return 0
                        ' Character 5 of ZCode chooses the axis. With "0", characters 6 and 7
                        ' times 100 go into X, so "12" gives 1200. Otherwise they go into VertOff,
                        ' and the other value stays 0.
                        If Mid(ZdatA, 5, 1) = "0" Then
                            X = CInt(Mid(ZdatA, 6, 2)) * 100
                        Else
                            VertOff = CInt(Mid(ZdatA, 6, 2)) * 100
                        End If
                        ZFormTag = HexZFormLab4.Tag.ToString
                        ' For rotation 0 or 2, Z takes X and DT takes VertOff. For 1 or 3 the two
                        ' swap, so the offset axes follow the rotation.
                        Rotat = Mid(ZFormTag, 5, 1)
                        Select Case Rotat
                            Case 0, 2
                                Z = X
                                DT = VertOff
                            Case 1, 3
                                Z = VertOff
                                DT = X
                        End Select

                        ActNames = "OUT8 " & ActNames
                        ' The FormID parameter is replaced by the first three characters of ZCode.
                        ' GetActives, GetTurn and HexWriteRoutine then use this new value.
                        FormID = Mid(ZdatA, 1, 3)

                        For i As Integer = 1 To 8
                            VTag(i) = CTVTag(CTIndices(i))
                            ExDancer(i) = Int(CTVTag(CTIndices(i)) / 100)
                            ' A saved left below 3500 gains Z and any other loses Z, before 1000
                            ' is taken off. With Z = 1200, a left of 2000 becomes 2200 and a left
                            ' of 5000 becomes 2800.
                            If CTVLeft(CTIndices(i)) < 3500 Then
                                VLeft(i) = CTVLeft(CTIndices(i)) + Z - 1000
                            Else
                                VLeft(i) = CTVLeft(CTIndices(i)) - Z - 1000
                            End If
                            If CTVTop(CTIndices(i)) < 3500 Then
                                VTop(i) = CTVTop(CTIndices(i)) + DT - 1000
                            Else
                                VTop(i) = CTVTop(CTIndices(i)) - DT - 1000
                            End If
                        Next
                    Case 5          'CT4
                        ActNames = "CT4 " & ActNames
                        ZFormTag = HexZFormLab5.Tag.ToString
                        Rotat = Mid(ZFormTag, 5, 1)
                        ' FormID comes from the first three characters of the label tag, and the
                        ' Formations query below uses it.
                        FormID = Mid(ZFormTag, 1, 3)

                        'get formation data to find shorties
                        CTFormsDs = New DataSet
                        sSql = "SELECT * FROM Formations WHERE FormID = " & FormID & ";"

                        FormsDa = New OleDbDataAdapter(sSql, Connection)
                        FormsDa.Fill(CTFormsDs, "Forms")
                        '''  FIND SHORTIES
                        CTSp = Mid(CTFormsDs.Tables("Forms").Rows(0).Item(11).ToString, 1, 1)
                        ' Column 11 of the formation row holds two digits. The first is CTSp and
                        ' the second is CTDn, and both are active slot numbers from 1 to 8.
                        CTDn = Mid(CTFormsDs.Tables("Forms").Rows(0).Item(11).ToString, 2, 1)

                        ' Only the two positions CTIndices(CTSp) and CTIndices(CTDn) are loaded.
                        ' If both are the same position, the first Case wins and only CTSp is
                        ' used.
                        For Ord = 1 To 12
                            Select Case Ord
                                Case CTIndices(CTSp)
                                    TCid = CTSp
                                Case CTIndices(CTDn)
                                    TCid = CTDn
                                Case Else
                                    Continue For
                            End Select
                            ExDancer(TCid) = Int(CTVTag(Ord) / 100)
                            CSel(Ord) = TCid                'Store current dancers returned to Actives id
                            VTag(TCid) = CTVTag(Ord)        'Current dancer 
                            VLeft(TCid) = CTVLeft(Ord) - 1000
                            VTop(TCid) = CTVTop(Ord) - 1000

                            ' The position opposite, six places on with wrap past 12, goes into
                            ' the active slot four places on with wrap past 8. For example, Ord 9
                            ' into slot 6 also puts position 3 into slot 2. CSel records both
                            ' links for the final loop.
                            TId = Ord + 6
                            If TId > 12 Then TId = TId - 12
                            TCid = TCid + 4
                            If TCid > 8 Then TCid = TCid - 8
                            ExDancer(TCid) = Int(CTVTag(TId) / 100)
                            CSel(TId) = TCid        'Store "now we're here" data
                            VTag(TCid) = CTVTag(TId)        'Current dancer
                            VLeft(TCid) = CTVLeft(TId) - 1000
                            VTop(TCid) = CTVTop(TId) - 1000

                        Next

                        '''  END SHORTIES

                        ''' get automation ready data
                        CTSp = Mid(CTFormsDs.Tables("Forms").Rows(0).Item(12).ToString, 1, 1)
                        ' Column 12 gives a second pair of slots. Each of these and its partner
                        ' four slots on is filled straight from the formation row.
                        CTDn = Mid(CTFormsDs.Tables("Forms").Rows(0).Item(12).ToString, 2, 1)

                        For ns As Integer = 1 To 8
                            ' ((x + 3) Mod 8) + 1 is x + 4 wrapped past 8, so CTSp = 6 also
                            ' selects slot 2. This matches the pairing used for the positions
                            ' above.
                            If ns = CTSp Or ns = (((CTSp + 3) Mod 8) + 1) Or ns = CTDn Or ns = (((CTDn + 3) Mod 8) + 1) Then
                                SgData = CTFormsDs.Tables("Forms").Rows(0).Item(ns).ToString
                                ' Formation column ns holds left in characters 1 to 4, top in
                                ' characters 5 to 8 and facing in characters 9 and 10.
                                SlotFacing = Mid(SgData, 9, 2)

                                Select Case Rotat
                                    Case 0, 2
                                        VLeft(ns) = Mid(SgData, 1, 4)
                                        VTop(ns) = Mid(SgData, 5, 4)
                                    Case 1, 3
                                        VLeft(ns) = Mid(SgData, 5, 4)
                                        ' Rotation 1 or 3 swaps the axes and sets top to 4400
                                        ' minus the stored left. It also turns facing by 8 modulo
                                        ' 32, so 28 becomes 4.
                                        VTop(ns) = 4400 - CInt(Mid(SgData, 1, 4))
                                        SlotFacing += 8 : If SlotFacing > 31 Then SlotFacing -= 32
                                End Select
                                ' These filled slots get ExDancer 99 and a tag of 9900 plus the
                                ' facing, instead of a real dancer's tag.
                                ExDancer(ns) = 99
                                VTag(ns) = 9900 + SlotFacing
                            End If
                        Next
                End Select
        End Select
        ' The remapped slots must already be in place here, because GetActives, SetActsFromCode
        ' and GetTurn run with them. OkCode decides everything that follows.
        Call GetActives(FormID)
        Call SetActsFromCode(CTCode)
        OkCode = GetTurn(id, FormID)
        ' A refused turn, or a stored move that the CT call plays from the twelve, puts the saved
        ' dancers back first.
        If OkCode = 0 Or OkCode > 1000 Then
            For i As Integer = 1 To 12
                VLeft(i) = CTVLeft(i) : VTop(i) = CTVTop(i) : VTag(i) = CTVTag(i) : ExDancer(i) = CTExDancer(i)
            Next
        End If
        ' Every code from 1 to 1000, including those above 350, falls through. It is kept in CTEnd
        ' and then played.
        Select Case OkCode
            Case 0 : Return 0
            Case Is > 1000 : Return OkCode
            Case Is > 350 '  means we return and the code is appended to next form
        End Select
        CTEnd = OkCode


        ''  WE NEED TO MOVE THE CT 8 DANCERS ACCORDING TO THE ORDERS PROVIDED
        Select Case HexMode
            Case 2, 3, 5        ' Six step or CT4
                ' The frames of each active slot, from 0 to CallLen, are copied to frame 100
                ' onward, with 1000 added back to both coordinates and facing unchanged. The range
                ' from 100 up serves as a scratch copy, so the loop below can overwrite frames 0
                ' to CallLen for all twelve positions.
                For h As Integer = 1 To 8
                    For FrameNo = 0 To CallLen
                        ExFrames(FrameNo + 100, h, 0) = ExFrames(FrameNo, h, 0) + 1000
                        ExFrames(FrameNo + 100, h, 1) = ExFrames(FrameNo, h, 1) + 1000
                        ExFrames(FrameNo + 100, h, 2) = ExFrames(FrameNo, h, 2)
                    Next
                Next
            Case 4  'Z-Hex Forms
                For h As Integer = 1 To 8
                    For FrameNo = 0 To CallLen
                        ExFrames(FrameNo + 100, h, 2) = ExFrames(FrameNo, h, 2)
                        ' A frame below 2500 loses Z, any other gains it, and 1000 is then added.
                        ' With Z = 1200, a dancer loaded at 2200 who has not moved returns to
                        ' 2000, and one loaded at 2800 returns to 5000.
                        If ExFrames(FrameNo, h, 0) < 2500 Then
                            ExFrames(FrameNo + 100, h, 0) = (ExFrames(FrameNo, h, 0) - Z) + 1000
                        Else
                            ExFrames(FrameNo + 100, h, 0) = (ExFrames(FrameNo, h, 0) + Z) + 1000
                        End If
                        If ExFrames(FrameNo, h, 1) < 2500 Then
                            ExFrames(FrameNo + 100, h, 1) = (ExFrames(FrameNo, h, 1) - DT) + 1000
                        Else
                            ExFrames(FrameNo + 100, h, 1) = (ExFrames(FrameNo, h, 1) + DT) + 1000
                        End If
                    Next
                Next
        End Select
        'end of special handling
        For i As Integer = 1 To 12
            ' WhoDan is the active slot that plays position i. Mode 5 reads CSel, and the other
            ' modes take the first j with CTIndices(j) = i.
            WhoDan = 0
            Select Case HexMode
                Case 5
                    If CSel(i) > 0 Then WhoDan = CSel(i)
                Case Else
                    For j As Integer = 1 To 8
                        If CTIndices(j) = i Then WhoDan = j : Exit For
                    Next
            End Select
            Select Case WhoDan
                Case 0
                    ' A position with no active slot holds its saved place in every frame. The
                    ' first two tag digits give the dancer and digits 3 and 4 give the facing, so
                    ' 1207 gives dancer 12 facing 07.
                    ExDancer(i) = Mid(CStr(CTVTag(i)), 1, 2)
                    For FrameNo = 0 To CallLen
                        ExFrames(FrameNo, i, 0) = CTVLeft(i)
                        ExFrames(FrameNo, i, 1) = CTVTop(i)
                        ExFrames(FrameNo, i, 2) = Mid(CStr(CTVTag(i)), 3, 2)
                    Next
                Case Else
                    ' A played position copies its active slot's scratch frames back into frames 0
                    ' to CallLen, in the original twelve-slot numbering.
                    ExDancer(i) = Mid(CStr(VTag(WhoDan)), 1, 2)
                    For FrameNo = 0 To CallLen
                        ExFrames(FrameNo, i, 0) = ExFrames(FrameNo + 100, WhoDan, 0)
                        ExFrames(FrameNo, i, 1) = ExFrames(FrameNo + 100, WhoDan, 1)
                        ExFrames(FrameNo, i, 2) = ExFrames(FrameNo + 100, WhoDan, 2)
                    Next
            End Select
        Next

        ' Only modes 4 and 5 publish the collected names.
        If HexMode > 3 Then CrtActName = ActNames

        If MLoad = False And RMode <> 1 Then
            ' The record key combines the inputs. For example, id 3 with FormID 125 gives 993125.
            ' This step is skipped while MLoad is True or RMode is 1.
            HexWriteRoutine(990000 + (id * 1000) + FormID, "")
        End If

        ' Resets the step counter and sets Exec before ExStart begins playback of the rebuilt
        ' frames.
        CStep = 0
        Exec = 1
        ExStart()
        Return 1
HError:
        Resume Next
    End Function

    ''' <summary>
    ''' Reads the ArrCode of HexForm and uses character SelArr of it as the arrangement number,
    ''' which chooses a six-character boy/girl pattern.
    ''' </summary>
    Public Sub HexSetState()
        Dim BGPattern As String = ""
        Dim TmpSequ As String = ""
        Dim FormArr As String = ""
        Dim Ctr As Integer
        Dim bCtr As Integer
        Dim GCtr As Integer

        Dim FormsDa As OleDbDataAdapter
        Dim CtorFormsDs As DataSet
        Dim CtrSql As String = ""

        Dim ActArr As Integer
        Dim CurrLab As System.Windows.Controls.Label

        CtorFormsDs = New DataSet()

        'this allows the calls to be adapted to the starting "handed ness" of turncall
        Dim DanceSequ As String = ""

        On Error GoTo HError

        CtrSql = "SELECT FormID, ArrCode " & _
            "FROM HexForms " & _
            "WHERE FormID = " & HexForm & ";"

        FormsDa = New OleDbDataAdapter(CtrSql, Connection)
        FormsDa.Fill(CtorFormsDs, "Forms")

        FormArr = CtorFormsDs.Tables("Forms").Rows(0).Item(1).ToString

        ' Rotates the boys' order right by BPlace - 1 places. With BPlace 3, "123456" becomes
        ' "561234". The girls' order below is rotated the same way by GPlace.
        TmpSequ = CType(ComHexBRot.Items(RotB - 1), ListItem).ListItemTag
        If BPlace > 1 Then
            TmpSequ = Mid(TmpSequ, 8 - BPlace) & Mid(TmpSequ, 1, 7 - BPlace)
        End If
        DanceSequ = CType(ComHexGRot.Items(RotG - 1), ListItem).ListItemTag
        If GPlace > 1 Then
            DanceSequ = Mid(DanceSequ, 8 - GPlace) & Mid(DanceSequ, 1, 7 - GPlace)
        End If

        ActArr = Mid(FormArr, SelArr, 1)
        CurrLab = GrdHexActives.FindName("HexRLab" & ActArr)   ' search each label

        ' When ArrCode ends in "A", arrangement 7 uses "112221" and 8 uses "221112". A higher
        ' number leaves BGPattern empty, so HexState stays empty.
        If Right(FormArr, 1) = "A" And ActArr > 6 Then
            Select Case ActArr - 6
                Case 1
                    BGPattern = "112221"
                Case 2
                    BGPattern = "221112"
            End Select

        Else
            CurrLab = GrdHexActives.FindName("HexRLab" & ActArr)
            ' In every other case, the pattern is read from the tag of the label named HexRLab
            ' followed by the arrangement number.
            BGPattern = CurrLab.Tag.ToString
        End If

        HexState = ""

        ' BGPattern holds six characters: 1 for a boy and 2 for a girl. Each boy takes the next
        ' digit of the boys' order, and each girl takes the next digit of the girls' order. Boy n
        ' becomes hex digit 2n-1 and girl n becomes 2n, so boys always get odd codes and girls
        ' even ones.
        For Ctr = 1 To 6
            ' For example, pattern "112221" with boys "561234" and girls "123456" builds "9B2461".
            Select Case Mid(BGPattern, Ctr, 1)
                Case "1"
                    bCtr += 1
                    Select Case Mid(TmpSequ, bCtr, 1)
                        Case "1" : HexState += "1"
                        Case "2" : HexState += "3"
                        Case "3" : HexState += "5"
                        Case "4" : HexState += "7"
                        Case "5" : HexState += "9"
                        Case "6" : HexState += "B"
                    End Select

                Case "2"
                    GCtr += 1
                    Select Case Mid(DanceSequ, GCtr, 1)
                        Case "1" : HexState += "2"
                        Case "2" : HexState += "4"
                        Case "3" : HexState += "6"
                        Case "4" : HexState += "8"
                        Case "5" : HexState += "A"
                        Case "6" : HexState += "C"
                    End Select
            End Select
        Next


        Exit Sub
HError:
        ' An error resumes at the next statement, so a failed read can leave HexState short or
        ' empty.
        Resume Next
    End Sub

    'This function will be called from Hex Execution routines to get a turn code

    Public Function HexGetSequence() As String
        ' Each odd HexState code 2n-1 adds n to the boys' list and appends "1". Each even code 2n
        ' adds n to the girls' list and appends "2". Both also add ((n + 2) Mod 6) + 1 to a
        ' partner list, so 1 pairs with 4 and 6 with 3.
        Dim bTmp As String = ""
        Dim gTmp As String = ""

        Dim bTmpOr As String = ""
        Dim gTmpOr As String = ""

        'This allows the calls to be modified including string dancers
        Dim DStr As String = ""

        ' Characters other than 1 to 9 and A to C match no Case and add nothing, so the result can
        ' be shorter than expected.
        On Error Resume Next

        For bds As Integer = 1 To 6
            Select Case Mid(HexState, bds, 1)
                Case "1"
                    bTmp += "1"
                    gTmp += "4"
                    DStr += "1"
                Case "2"       'vice versa
                    bTmpOr += "1"
                    gTmpOr += "4"
                    DStr += "2"
                Case "3"
                    bTmp += "2"
                    gTmp += "5"
                    DStr += "1"
                Case "4"
                    bTmpOr += "2"
                    gTmpOr += "5"
                    DStr += "2"
                Case "5"
                    bTmp += "3"
                    gTmp += "6"
                    DStr += "1"
                Case "6"
                    bTmpOr += "3"
                    gTmpOr += "6"
                    DStr += "2"
                Case "7"
                    bTmp += "4"
                    gTmp += "1"
                    DStr += "1"
                Case "8"
                    bTmpOr += "4"
                    gTmpOr += "1"
                    DStr += "2"
                Case "9"
                    bTmp += "5"
                    gTmp += "2"
                    DStr += "1"
                Case "A"
                    bTmpOr += "5"
                    gTmpOr += "2"
                    DStr += "2"
                Case "B"
                    bTmp += "6"
                    gTmp += "3"
                    DStr += "1"
                Case "C"
                    bTmpOr += "6"
                    gTmpOr += "3"
                    DStr += "2"
            End Select
        Next

        ' The result is the six-character boy/girl string followed by the four lists. For "9B2461"
        ' this gives "112221" + "561" + "234" + "123" + "456".
        Return DStr & bTmp & gTmp & bTmpOr & gTmpOr
    End Function


End Class
