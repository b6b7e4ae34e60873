' Plays back and records routine steps for the CT8 formation screen, all through fields shared
' across the partial MainWindow class. HexRunRoutine reads a pair of LstRoutine items, a tag
' string at LInd and a code string at LInd + 1, and decodes them by fixed character positions. It
' then restores a saved formation, starts a timed step, or passes a call or turn to NextCall,
' HexGetTurn or HexCTGetTurn. HexCTSet sets up CTForm, CTIndices, CTNameLab and CTArr from the
' database. HexCTGetCode and HexCTOutline then read that state to build a numeric code and draw a
' box. HexCTInitCall looks up a move, builds its names and beats, and records it in the routine.
#Region "Imports"

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading

#End Region

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Plays one routine step from a tag and code pair; LInd points at the tag item, and the code
    ''' item must sit directly after it.
    ''' </summary>
    Private Sub HexRunRoutine(ByVal LInd As Integer)

        Dim callno, hmode, turnform, callmvid As Integer
        Dim nts, tcode, hstate, fgsql As String
        Dim wasrunning As Boolean

        nts = ""
        tcode = ""
        hstate = ""
        Dim mtitle As String = ""
        fgsql = ""

        ' On any error the handler resumes at the next statement, so a failing step is skipped and
        ' the step carries on. If item LInd + 1 is missing, for example, tcode stays empty and the
        ' step ends at EndRun.
        On Error GoTo RunError

        ' CrtBeats first takes the code item's list ID; the "W" case below overwrites it with a
        ' beat count read from the code string.
        CrtBeats = CType(LstRoutine.Items(LInd + 1), ListItem).ListItemID
        nts = CType(LstRoutine.Items(LInd), ListItem).ListItemTag.ToString
        tcode = CType(LstRoutine.Items(LInd + 1), ListItem).ListItemTag.ToString
        If Trim(nts) = "" Then GoTo EndRun
        ' When character 4 of the tag is "Z", HexZInitRoutine handles setup and hmode is copied
        ' from HexMode. The jump to Skip still lets the call or turn in characters 1 to 3 be
        ' dispatched.
        If Mid(nts, 4, 1) = "Z" Then   'Run Zarky Routine
            HexZInitRoutine(LInd)
            hmode = HexMode
            GoTo Skip
        End If
        ' Character 4 of the code selects the branch. "W" starts a timed step, "H" restores a
        ' saved formation when the tag is also "W", and anything else falls through to normal tag
        ' decoding.
        Select Case Mid(tcode, 4, 1) 'Check if hex call

            Case "W"
                HexSetToAll()
                ' Characters 59 and 60 hold a two-digit beat count, and CallLen is four times it,
                ' so "08" gives 32. The timer tag receives the whole code string before ExStart is
                ' called.
                CrtBeats = CInt(Mid(tcode, 59, 2))
                CallLen = CrtBeats * 4
                Exec = 13
                ExTimer.Tag = tcode
                ExStart()
                GoTo EndRun

            Case "H"
                ' Restores a saved formation state from characters 5 to 7 (formation), 17 to 22
                ' (state) and 28 (flip). It returns directly, so HexSyncLabs at EndRun is not
                ' called on this path.
                If Mid(nts, 4, 1) = "W" Then
                    ManOn(False)
                    HexState = Mid(tcode, 17, 6)
                    HexForm = Mid(tcode, 5, 3)
                    Flipped = Mid(tcode, 28, 1)
                    HexSetFasrLabs("F")
                    HexArkySet(False)
                    hstate = "1000000000000000"
                    HexSetRotState(GetFormArrCode(HexForm, True))
                    ' For example, SelArr 2 gives ActCode 3000.
                    ActCode = (SelArr + 1) * 1000
                    SelectForm(HexForm)
                    Dim dsFG As New System.Data.DataSet
                    Dim daFG As OleDb.OleDbDataAdapter
                    Dim ngroup As Integer = GetFGroup(HexForm, True)
                    ' Column 3 of the first FormGroups row for the formation's group is shown in
                    ' HexCLab17. If no row exists, Rows(0) fails and the label is left unchanged.
                    fgsql = "SELECT * FROM FormGroups WHERE FGroup = ?;"
                    daFG = New OleDb.OleDbDataAdapter(fgsql, Connection)
                    daFG.SelectCommand.Parameters.AddWithValue("FGroup", ngroup)
                    daFG.Fill(dsFG, "Group")
                    HexCLab17.Content = dsFG.Tables("Group").Rows(0).Item(3).ToString
                    MLoad = True
                    ' Whether routine playback was running is captured before HexShowState, so
                    ' RunOn(True) can restart it afterwards. MLoad stays set for the whole
                    ' restore.
                    If HexMRun Then wasrunning = True
                    HexShowState(hstate, 0)
                    If wasrunning Then RunOn(True)
                    MLoad = False
                    If HexMRun Then RoutTimer.Start()
                    Exit Sub
                End If

            Case Else
                If tcode = "" Then GoTo EndRun
        End Select

        ' The mode digit is character 11 of the tag. A mode below 2, while the CT actives grid is
        ' visible and HexShad is above 0, first switches HexMode to 3 and clicks active 16.
        hmode = Mid(nts, 11, 1)
        If hmode < 2 And GrdCTActives.Visibility = Visibility.Visible And HexShad > 0 Then
            HexMode = 3
            HexCActClick(16, False)
        End If
        HexArkySet(False)
        ' Character 32 switches arky on, and characters 34 to 49 hold one state digit for each of
        ' the sixteen positions.
        If Mid(nts, 32, 1) = "1" Then HexArkySet(True)
        hstate = Mid(nts, 34, 16)
        ' For modes above 3, HexInitRoutine runs with MsgCode 98765 set only for the duration of
        ' that call.
        If hmode > 3 Then
            MsgCode = 98765
            HexInitRoutine(LInd)
            MsgCode = 0
            GoTo Skip
        Else
            ' Characters 50 to 54 become the label. In the loop, each nonzero colour is reset to
            ' 1, then state digit 1 marks A, 2 marks C and 3 marks both as 2. For example,
            ' "3000..." sets HexACol(0) and HexCCol(0) to 2.
            HexCLab17.Content = Trim(Mid(nts, 50, 5))
            Dim a As Integer
            For a = 0 To 15
                If HexACol(a) <> 0 Then HexACol(a) = 1
                If HexCCol(a) <> 0 Then HexCCol(a) = 1
                Select Case Mid(hstate, a + 1, 1)
                    Case "1" : HexACol(a) = 2
                    Case "2" : HexCCol(a) = 2
                    Case "3" : HexACol(a) = 2 : HexCCol(a) = 2
                End Select
            Next a
        End If
Skip:
        callno = Mid(nts, 1, 3)
        ' A callno of 0 does nothing. Numbers below 991 are calls, and numbers above 990 are
        ' turns numbered callno - 990, so 993 is turn 3.
        Select Case callno
            Case 0
            Case Is < 991
                MInit = False
                If hmode < 4 And GrdZActives.Visibility = Visibility.Visible Then HexZOn(0) 'Turn off Zarky Labs
                Select Case hmode
                    Case 0, 1
                        GrdCTActives.Visibility = Visibility.Hidden
                        HexMode = hmode
                        ' Modes 0 and 1 take the formation from characters 5 to 7, and modes 2 and
                        ' 3 take it from 8 to 10. For example, callno 12 with "045" gives callmvid
                        ' 12045.
                        callmvid = callno * 1000 + CInt(Mid(nts, 5, 3))
                        ' Modes 0 and 1 store characters 12 to 15 in ActCode, while modes 2 and 3
                        ' store the same characters in CTCode.
                        ActCode = Mid(nts, 12, 4)
                        NextCall(callmvid, CallArray(callno).Spoken)
                    Case 2, 3
                        GrdCTActives.Visibility = Visibility.Visible
                        HexMode = hmode
                        callmvid = callno * 1000 + CInt(Mid(nts, 8, 3))
                        CTCode = Mid(nts, 12, 4)
                        NextCall(callmvid, CallArray(callno).Spoken)

                    Case Is > 3
                        ' Modes above 3 take the formation from CTForm, set by HexCTSet, instead
                        ' of from the tag.
                        callmvid = callno * 1000 + CTForm
                        NextCall(callmvid, CallArray(callno).Spoken)

                End Select
            Case Is > 990
                ' While MInit is set, callno 997 skips this pair and selects the next entry.
                If callno = 997 And MInit = True Then
                    MLoad = False
                    LstRoutine.SelectedIndex = LInd + 2
                    GoTo EndRun
                End If
                MInit = False
                Select Case hmode
                    Case Is > 3
                        ' The turn number is callno - 990, so 995 is turn 5. Modes 0 and 1 use
                        ' HexGetTurn with characters 5 to 7, and the other modes use HexCTGetTurn.
                        HexCTGetTurn(callno - 990, CTForm)
                    Case 0, 1
                        turnform = Mid(nts, 5, 3)
                        HexGetTurn(callno - 990, turnform)
                    Case 2, 3
                        turnform = CInt(Mid(nts, 8, 3))
                        HexCTGetTurn(callno - 990, turnform)
                End Select
        End Select
EndRun:
        ' Paths that reach EndRun resync the labels and clear MLoad; the restore branch exits
        ' before this point.
        HexSyncLabs("")
        MLoad = False
        Exit Sub

RunError:
        Resume Next

    End Sub

    ''' <summary>
    ''' Looks up move MvID, builds CrtActName, CrtName and CrtBeats, and adds the move to the
    ''' routine. The move is only taken when its formation matches CTForm and HexMode is 2 or
    ''' higher.
    ''' </summary>
    Public Sub HexCTInitCall(ByVal MvID As Integer)

        Dim [set], fnum As Integer
        Dim formst, tcode As String
        Dim sql As String = ""
        Dim daM As OleDb.OleDbDataAdapter
        Dim dsM As New DataSet

        ' Any failing statement is skipped and the method carries on with the next one.
        On Error Resume Next
        sql = "SELECT * FROM Moves WHERE MvID = ?;"
        daM = New OleDb.OleDbDataAdapter(sql, Connection)
        daM.SelectCommand.Parameters.AddWithValue("MvID", MvID)
        daM.Fill(dsM, "Moves")
        tcode = dsM.Tables("Moves").Rows(0).Item(3).ToString
        ' The first three characters of column 3 of the move row are its formation number; moves
        ' for a formation other than CTForm return at once.
        If Not CInt(Mid(tcode, 1, 3)) = CTForm Then Exit Sub

        ' Move 7025 with ActCode "2000" in the listed formations becomes move 467000 + HexForm, so
        ' formation 310 gives 467310. It then switches to mode 1, hides the CT grid and goes
        ' through InitCall instead.
        If MvID = 7025 And ActCode = "2000" Then
            Select Case HexForm
                Case 3, 301, 305 To 316

                    MvID = 467000 + HexForm
                    HexMode = 1
                    GrdCTActives.Visibility = Visibility.Hidden
                    HexActClick(0, False)
                    CrtActName = "HD "
                    InitCall(MvID)
                    Exit Sub
            End Select
        End If

        ' Modes 4 and 5 start the name from HexSLab4 or HexSLab5. They then append each Zarky
        ' label marked 2, except positions 1, 2, 6 and 14 and any label reading "CT4".
        If HexMode > 3 Then
            Select Case HexMode - 4
                Case 0
                    CrtActName = HexSLab4.Content.ToString & " "
                Case 1
                    CrtActName = HexSLab5.Content.ToString & " "
            End Select
            For a As Integer = 1 To 15
                Select Case a - 1
                    Case 0, 1, 5, 13
                    Case Else
                        If HexZCol(a) = 2 Then

                            Dim al As Label = GrdZActives.FindName("HexZLab" & a)

                            If Not a = 0 And Not al.Content.ToString = "CT4" Then
                                CrtActName = CrtActName & al.Content.ToString & " "
                            End If
                        End If
                End Select
            Next a

        End If
        ' MvID packs the call number in its thousands and the formation below, so 12045 splits
        ' into fnum 12 and fm 45.
        fnum = CInt(Int(MvID / 1000))
        Dim fm As Integer = MvID - fnum * 1000

        ' Calls 900 to 920 are named by fixed text for formation 11 and by the CLabGen12 tooltip
        ' otherwise; all other calls use CallArray's FullName.
        If fnum < 900 Or fnum > 920 Then
            CrtName = CallArray(fnum).FullName
        Else
            If fm = 11 Then
                CrtName = "PROMENADE HOME"
            Else
                CrtName = CLabGen12.ToolTip.ToString
            End If

        End If

        [set] = GetFGroup(fm, False)

        formst = CallArray(fnum).Beats
        ' Beats is either empty (0 beats), a two-character beat count, or a formation list that is
        ' looked up.
        Select Case Len(formst)
            Case 0
                CrtBeats = 0
            Case 2
                CrtBeats = CInt(formst)
            Case Else
                CrtBeats = GetBeatsByForm(formst, fm, [set])
        End Select
        ' Below mode 2 a message is shown and nothing is recorded. Otherwise the move is written
        ' only when not loading, not running and RMode is not 1. The last routine item is removed
        ' when HexCTGetCall returns 0.
        If HexMode < 2 Then
            Msg = "CT8 formation not set!"
            CallMessage(1, 2, 2, "CTInitCall", "")
            Exit Sub
        Else
            If Not MLoad And Not MRun And Not RMode = 1 Then HexWriteRoutine(MvID, "")
            If HexCTGetCall(tcode, MvID) = 0 Then LstRoutine.Items.RemoveAt(LstRoutine.Items.Count - 1)
        End If

    End Sub

    ''' <summary>
    ''' Turns the HexCCol selections into a numeric code. The thousands come from CTArr + 1, the
    ''' hundreds from a chosen position and the lower digits from modifiers. For example, with CTArr
    ''' 1, positions 11 and 12 at 1 and positions 4, 8 and 13 set to 2, the code is 2000 + 400 + 20
    ''' + 1 = 2421.
    ''' </summary>
    Private Function HexCTGetCode() As String

        Dim ctset, a, f, i, y, z As Integer
        Dim clearcol As Boolean
        Dim nams As String = ""

        On Error GoTo Skip
        Dim ncode As Integer = 0

        Dim cc As Integer

        CrtActName = HexGetFasrName(17, "HexCLab") & " "

        ctset = 0
        cc = 0
        ncode = (CTArr + 1) * 1000

        ' A selection at 5 or 6 sets clearcol, so positions 11 and 12 are reset to 1 in the ctset
        ' 0 branch.
        If HexCCol(5) = 2 Or HexCCol(6) = 2 Then

            clearcol = True

        Else

            ' This matching runs only when 11 or 12 is not 1. In it, nams collects in ascending
            ' order each dancer 1 to 4 whose CTNameLab matches a selected 11 (value 1) or 12
            ' (value 2), giving for example "13".
            If Not HexCCol(11) = 1 Or Not HexCCol(12) = 1 Then


                If CTArr > 4 Then
                    If HexForm = 28 Or HexForm = 29 Or HexForm = 101 Or HexForm = 102 Then GoTo SetCode

                End If

                For a = 1 To 4
                    For i = 11 To 12
                        If HexCCol(i) = 2 Then
                            If CTNameLab(a) = i - 10 Then
                                nams = nams & a
                            End If
                        End If
                    Next
                Next a

                If nams = "" Then GoTo SetCode
                ' At the first of 3 or 4 that is selected, the first digit of tag 5 or 6 is folded
                ' from 5 to 8 down to 1 to 4. It sets ctset to 5 or 6 when that dancer is first or
                ' last in nams and also one of the two digits of tag i; with no match it jumps
                ' with ctset 0.
                For i = 3 To 4
                    If HexCCol(i) = 2 Then
                        For a = 5 To 6
                            Dim pt As Integer

                            If Not HexCTag(a) = "" Then
                                pt = CInt(Mid(HexCTag(a), 1, 1))
                            Else
                                pt = 0
                            End If
                            If pt > 4 Then pt = pt - 4

                            If pt = Val(Mid(nams, 1, 1)) Or pt = Val(Right(nams, 1)) Then
                                If pt = Val(Mid(HexCTag(i), 1, 1)) Or pt = Val(Mid(HexCTag(i), 2, 1)) Then

                                    ctset = a

                                    GoTo SetCode

                                End If
                            End If

                        Next a

                        GoTo SetCode

                    End If

                Next

                ' Two-digit tags are folded to 1 to 4 and put in ascending order, so "72" becomes
                ' 2 and 3, and then compared with the first and last dancers in nams. A match sets
                ' ctset to 3 or 4 and cc to 5 or 6, so the label name comes from position 11 or
                ' 12.
                For i = 3 To 4
                    If Len(HexCTag(i)) = 2 Then
                        z = Mid(HexCTag(i), 1, 1)
                        If z > 4 Then z = z - 4
                        y = Mid(HexCTag(i), 2, 1)
                        If y > 4 Then y = y - 4

                        If z > y Then
                            f = z
                            z = y
                            y = f
                        End If

                        If z = CInt(Mid(nams, 1, 1)) And y = CInt(Right(nams, 1)) Then
                            ctset = i
                            If HexCCol(11) = 2 Then cc = 5
                            If HexCCol(12) = 2 Then cc = 6
                            Exit For

                        End If

                    End If

                Next
            End If
        End If

SetCode:
        ' With no ctset, the first of 3 to 6 adds hundreds and the first of 7 to 12 adds tens (10,
        ' 20, 70, 80, 50, 60). Positions 13, 14, 15 and 20 add 1, 2, 30 and 40, and each adds its
        ' label name.
        Select Case ctset
            Case 0
                For a = 3 To 6
                    If HexCCol(a) = 2 Then
                        ncode = ncode + a * 100
                        CrtActName = CrtActName & HexGetFasrName(a, "HexCLab") & " "
                        Exit For
                    End If
                Next

                If clearcol Then
                    HexCCol(11) = 1
                    HexCCol(12) = 1
                End If

                For a = 7 To 12
                    If HexCCol(a) = 2 Then
                        Select Case a
                            Case 7 : z = 10
                            Case 8 : z = 20
                            Case 9 : z = 70
                            Case 10 : z = 80
                            Case 11 : z = 50
                            Case 12 : z = 60
                        End Select
                        CrtActName = CrtActName & HexGetFasrName(a, "HexCLab") & " "
                        ncode = ncode + z
                        Exit For
                    End If
                Next a
                If HexCCol(13) = 2 Then
                    ncode = ncode + 1
                    CrtActName = CrtActName & HexGetFasrName(13, "HexCLab") & " "
                End If
                If HexCCol(14) = 2 Then
                    ncode = ncode + 2
                    CrtActName = CrtActName & HexGetFasrName(14, "HexCLab") & " "
                End If
                If HexCCol(15) = 2 Then
                    ncode = ncode + 30
                    CrtActName = CrtActName & HexGetFasrName(15, "HexCLab") & " "
                End If
                If HexCCol(20) = 2 Then
                    ncode = ncode + 40
                    CrtActName = CrtActName & HexGetFasrName(20, "HexCLab") & " "
                End If


            ' A found ctset gives the hundreds. The name comes from ctset, or from 11 or 12
            ' according to cc, and only modifier 13 is added.
            Case Is > 0
                ncode = ncode + ctset * 100
                Select Case cc
                    Case 0
                        CrtActName = CrtActName & HexGetFasrName(ctset, "HexCLab") & " "
                    Case 5
                        CrtActName = CrtActName & HexGetFasrName(11, "HexCLab") & " "
                    Case 6
                        CrtActName = CrtActName & HexGetFasrName(12, "HexCLab") & " "
                End Select
                If HexCCol(13) = 2 Then
                    ncode = ncode + 1
                    CrtActName = CrtActName & HexGetFasrName(13, "HexCLab") & " "
                End If
        End Select
        If CrtActName = "" Then CrtActName = "CT8 "

        LbCrams.Content = CStr(ncode)
        Return CStr(ncode)

Skip:
        Resume Next

    End Function

    ''' <summary>
    ''' Shows or hides four Zarky lines as a box around the dancers. The box uses frame 0 of
    ''' ExFrames for the four CTIndices dancers and their partners six apart. Setup starts from
    ''' 2500, keeps the smallest x and y, takes 200 off each, scales by mag and insets every side
    ''' equally inside a square of 7000 * mag. With mag 0.1 and a smallest x of 1200, tx1 is 100, so
    ''' the right edge is at 600.
    ''' </summary>
    Private Sub HexCTOutline(ByVal Show As Boolean)

        Dim mag As Double
        Dim a, ty, ty1, tx1 As Integer

        Const cln As Double = 7000

        mag = FlowRate / cln * Scale

        On Error GoTo Skip
        If Show = False Then
            ZLineVis(1, 4, False)

        Else
            ZLineVis(1, 4, True)

            tx1 = 2500
            ty1 = 2500
            For a = 1 To 4

                ty = CTIndices(a)

                If tx1 > ExFrames(0, ty, 0) Then tx1 = ExFrames(0, ty, 0)
                If ty1 > ExFrames(0, ty, 1) Then ty1 = ExFrames(0, ty, 1)
                Select Case ty
                    Case Is < 7
                        If tx1 > ExFrames(0, ty + 6, 0) Then tx1 = ExFrames(0, ty + 6, 0)
                        If ty1 > ExFrames(0, ty + 6, 1) Then ty1 = ExFrames(0, ty + 6, 1)
                    Case Else
                        If tx1 > ExFrames(0, ty - 6, 0) Then tx1 = ExFrames(0, ty - 6, 0)
                        If ty1 > ExFrames(0, ty - 6, 1) Then ty1 = ExFrames(0, ty - 6, 1)
                End Select
            Next
            tx1 = Int((tx1 - 200) * mag)
            ty1 = Int((ty1 - 200) * mag)

            For a = 1 To 4
                Select Case a
                    Case 1 : ZLinePos(a, tx1, tx1, ty1, cln * mag - ty1)
                    Case 2 : ZLinePos(a, tx1, cln * mag - tx1, cln * mag - ty1, cln * mag - ty1)
                    Case 3 : ZLinePos(a, cln * mag - tx1, cln * mag - tx1, cln * mag - ty1, ty1)
                    Case 4 : ZLinePos(a, tx1, cln * mag - tx1, ty1, ty1)
                End Select

            Next a
        End If
        Exit Sub

Skip:
        Resume Next

    End Sub

    ''' <summary>
    ''' Sets up CT state for HexForm from the HexForms and Formations tables: CTForm, CTShad,
    ''' CTIndices, CTNameLab, CTFlip and CTArr.
    ''' </summary>
    Private Sub HexCTSet()

        Dim a, t, ct As Integer
        Dim flipts As Integer
        Dim arrdigits As String = ""
        Dim seq As String
        Dim gc(8) As Integer
        Dim ggc(8) As String
        Dim nc(8) As Integer
        Dim e(8) As Integer
        Dim kc As String = ""
        Dim cgc(8) As String
        Dim sql, code As String
        Dim tpos As String = ""
        Dim das As OleDb.OleDbDataAdapter
        Dim dsas As New DataSet
        Dim dsf As New DataSet
        Dim daF As OleDb.OleDbDataAdapter
        Dim fset As String = ""

        sql = ""

        On Error GoTo CTError

        ' Everything is reset first, so an early return leaves HexMode and CTArr at 0.
        HexMode = 0
        CTForm = 0
        CTEnd = 0
        CTShad = 0
        CallTimeFlag = 0
        CTArr = 0
        CTCode = ""
        HexShad = 0


        sql = "SELECT * FROM HexForms WHERE FormID = ?;"
        das = New OleDb.OleDbDataAdapter(sql, Connection)
        das.SelectCommand.Parameters.AddWithValue("FormID", HexForm)
        das.Fill(dsas, "HexForms")

        ' Column 36 holds the CT formation, and 0 means there is none. In column 37, character 10
        ' is the call-time flag and characters 3 to 6 are the dancer sequence.
        CTForm = CInt(dsas.Tables("HexForms").Rows(0).Item(36))
        If CTForm = 0 Then Exit Sub

        code = dsas.Tables("HexForms").Rows(0).Item(37).ToString

        CallTimeFlag = CInt(Mid(code, 10, 1))
        ' Flip and call-time flag are added and wrapped to 0 to 3, so 3 + 2 gives 1.
        flipts = Flipped + CallTimeFlag
        If flipts > 3 Then flipts = flipts - 4

        seq = Mid(code, 3, 4)

        sql = "SELECT * FROM Formations WHERE FormID = ?;"
        daF = New OleDb.OleDbDataAdapter(sql, Connection)
        daF.SelectCommand.Parameters.AddWithValue("FormID", CTForm)
        daF.Fill(dsf, "Forms")

        ' A value of 50 in column 29 marks a shadow: CTShad keeps the ID and CTForm becomes column
        ' 34. With column 21 filled, only sequence "1234" is replaced by it and the row is
        ' reloaded; any other sequence beeps and returns.
        If CInt(dsf.Tables("Forms").Rows(0).Item(29)) = 50 Then    'Shadow
            CTShad = CTForm
            CTForm = CInt(dsf.Tables("Forms").Rows(0).Item(34))
            If IsNothing(dsf.Tables("Forms").Rows(0).Item(21)) Then
                GoTo NoNewSeq
            Else
                fset = dsf.Tables("Forms").Rows(0).Item(21).ToString
            End If

            If fset = "" Then GoTo NoNewSeq
            If seq = "1234" Then
                seq = fset
                dsf.Dispose()
                daF.Dispose()
                dsf = New DataSet
                sql = "SELECT * FROM Formations WHERE FormID = ?;"
                daF = New OleDb.OleDbDataAdapter(sql, Connection)
                daF.SelectCommand.Parameters.AddWithValue("FormID", CTForm)
                daF.Fill(dsf, "Forms")
            Else
                VBeep(1)
                Exit Sub

            End If
        End If

NoNewSeq:
        ' Each sequence character maps to a dancer through HexGetDancer. Slots 1 to 4 take that
        ' dancer and slots 5 to 8 its partner six away, so 3 pairs with 9 and 8 pairs with 2.
        For a = 1 To 4
            t = HexGetDancer(Mid(seq, a, 1))
            Select Case t
                Case Is < 7
                    CTIndices(a) = t
                    CTIndices(a + 4) = t + 6
                Case Is > 6
                    CTIndices(a) = t
                    CTIndices(a + 4) = t - 6
            End Select
        Next a

        ' Characters 9 and 10 of each position give a facing from 0 to 31, which is turned 8 per
        ' flip step modulo 32; with flipts 2, facing 28 becomes 12. The first character of the
        ' dancer's VTag is kept, and the first four positions also go to CTNameLab.
        For a = 1 To 8

            tpos = dsf.Tables("Forms").Rows(0).Item(a).ToString
            e(a) = CInt(Mid(tpos, 9, 2))
            Select Case flipts - 1
                Case 0
                    e(a) = e(a) + 8
                    If e(a) > 31 Then e(a) = e(a) - 32
                Case 1
                    e(a) = e(a) + 16
                    If e(a) > 31 Then e(a) = e(a) - 32
                Case 2
                    e(a) = e(a) + 24
                    If e(a) > 31 Then e(a) = e(a) - 32

            End Select
            cgc(a) = Mid(VTag(CTIndices(a)), 1, 2) & Format(e(a), "00")
            ggc(a) = Mid(cgc(a), 1, 1)
            If a < 5 Then CTNameLab(a) = ggc(a)

        Next a

        CTFlip = flipts

        arrdigits = dsf.Tables("Forms").Rows(0).Item(22).ToString

        ggc(0) = ""

        For a = 1 To 8
            ggc(0) = ggc(0) & ggc(a)
        Next
        ct = 0
        ' The eight characters must form one of six patterns, giving ct 1 to 6. CTArr is the first
        ' of the six digits in column 22 equal to ct, so digits "351624" with ct 1 give CTArr 3.
        ' Both exits set HexMode 1.
        Select Case ggc(0)
            Case "12121212"
                ct = 1
            Case "21212121"
                ct = 2
            Case "11221122"
                ct = 5
            Case "22112211"
                ct = 6
            Case "12211221"
                ct = 3
            Case "21122112"
                ct = 4
        End Select

        For a = 1 To 6
            If Val(Mid(arrdigits, a, 1)) = ct Then
                CTArr = a
                HexMode = 1
                Exit Sub
            End If
        Next a

        HexMode = 1
        CTArr = 0
        Exit Sub

CTError:
        Resume Next
    End Sub

End Class
