' Drives the automatic caller. AutoStandardCode tests a coded criteria string against the current
' formation, group, arrangement (SelArr) and act code, and calls AutoStandardParallel for its P
' criterion. AutoCP picks a random act code and a random KeyList call and shows them.
' AutoPreferred reads Moves rows for the preferred calls through OleDb and pushes one onto the
' stack. The handlers keep one auxiliary grid visible at a time, and PrefAddClick fills PrefList,
' whose CallIDs AutoPreferred turns into MvIDs as CallID*1000+SquForm.
Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Partial Public Class MainWindow
    Inherits Window

#Region " GLOBALS1 "

#End Region

#Region " AUTOCALLER "

    'Check call form and group against user selected arrangements
    Private Function AutoStandardCode(ByVal FGPCode As String, ByVal CallID As Integer, ByVal FormID As Integer, ByVal FGroup As Integer, ByVal Acts As String) As Integer
        ' z1 records which criteria letters appear (slot 1 F, 2 G, 3 R, 4 T, 5 A, 6 P) and Z
        ' records which of them matched. The result is 1 when the two agree, or 7 instead when the
        ' code starts with #, and 0 otherwise. Example: "#F012G03" with FormID 12 and FGroup 3
        ' gives z1 = Z = "110000" and returns 7.
        Dim Z As String, z1 As String, f As Boolean, s As Integer, i As Integer, m As Integer, p As String
        Dim Q As Boolean
        p = ""
        f = False
        z1 = "000000"
        Z = "000000"
        On Error Resume Next
        ' A leading # only changes the success value from 1 to 7; the loop starts at position 2,
        ' so the first character is never read as a criterion.
        If Mid(FGPCode, 1, 1) = "#" Then f = True
        ' A trailing W limits the code to formations whose end text, from character 13 on, is a
        ' right- or left-hand box.
        If Right(FGPCode, 1) = "W" Then
            Select Case Mid(GetCtEnds(FormID, 3), 13)
                Case "RH BOX", "LH BOX"
                Case Else
                    Return 0
            End Select
        End If
        ' Digits and unhandled letters fall through the Select, so only the letters below act as
        ' criteria, and each reads its payload from the characters that follow it.
        For i = 2 To Len(FGPCode)
            p = Mid(FGPCode, i, 1)
            Select Case p
                Case "Z"
                    ' Z decides alone: the result depends only on whether LastCall equals the next
                    ' three digits, ignoring all other criteria and the # prefix.
                    If LastCall = CInt(Mid(FGPCode, i + 1, 3)) Then Return 1
                    Return 0
                Case "F", "G"
                    If p = "F" Then
                        Mid(z1, 1, 1) = "1"
                        Select Case CInt(Mid(FGPCode, i + 1, 3))
                            ' A payload of 0 matches any formation; likewise 0 in the G payload
                            ' matches any group.
                            Case 0, FormID
                                Mid(Z, 1, 1) = "1"
                        End Select
                    End If
                    If p = "G" Then
                        Mid(z1, 2, 1) = "1"
                        Select Case CInt(Mid(FGPCode, i + 1, 2))
                            Case 0, FGroup
                                Mid(Z, 2, 1) = "1"
                        End Select
                    End If
                Case "R"
                    Mid(z1, 3, 1) = "1"
                    ' R is followed by a run of arrangement digits. Any one equal to SelArr marks
                    ' a match, but a non-digit reached before a match makes the whole code return
                    ' 0.
                    For s = i + 1 To Len(FGPCode)
                        If Not IsNumeric(Mid(FGPCode, s, 1)) Then Return 0
                        If CInt(Mid(FGPCode, s, 1)) = SelArr Then
                            Mid(Z, 3, 1) = "1"
                            Exit For
                        End If
                    Next
                Case "T"
                    Mid(z1, 4, 1) = "1"
                    ' T compares four characters with the whole Acts string, while A below
                    ' compares three characters with characters 2 to 4 of Acts.
                    If Mid(FGPCode, i + 1, 4) = Acts Then Mid(Z, 4, 1) = "1"
                Case "A"
                    Mid(z1, 5, 1) = "1"
                    If Mid(FGPCode, i + 1, 3) = Mid(Acts, 2, 3) Then Mid(Z, 5, 1) = "1"
                Case "P"
                    ' P in position 2 returns directly, 1 if the parallel check passes and 7 if
                    ' not; elsewhere it becomes the sixth criterion. Its three digits are a call
                    ' number, combined as number*1000+FormID into a move ID.
                    Select Case i
                        Case 2
                            Q = AutoStandardParallel(CInt(Mid(FGPCode, 3, 3)) * 1000 + FormID, Acts)
                            If Q Then Return 1
                            Return 7
                        Case Else
                            Mid(z1, 6, 1) = "1"
                            Q = AutoStandardParallel(CInt(Mid(FGPCode, i + 1, 3)) * 1000 + FormID, Acts)
                            If Q Then Mid(Z, 6, 1) = "1"
                    End Select
            End Select
        Next
        ' With # the result is 7 on a full match and 0 otherwise, never 1.
        Select Case f
            Case False
                If z1 = Z Then
                    m = 1
                    Return m
                Else
                    m = 0
                    Return m
                End If
            Case True
                If z1 = Z Then
                    m = 7
                    Return m
                End If
                m = 0
        End Select
        Return m
    End Function

    'Check on IF AUTO criteria
    Private Function AutoStandardParallel(ByVal MvID As Integer, ByVal Acts As String) As Boolean
        ' Scans the move string from position 4 for an X entry whose arrangement digit minus 1
        ' equals SelArr and whose next three characters equal characters 2 to 4 of Acts. For
        ' example, "X3" followed by those characters passes when SelArr is 2. Any error beeps and
        ' leaves the default False.
        Dim ActChars As String = Mid(Acts, 2, 3)
        Dim newmoveA As String = GetMove(MvID)
        Dim j As Integer
        On Error GoTo EH
        For j = 4 To Len(newmoveA)
            If Mid(newmoveA, j, 1) = "X" And Mid(newmoveA, j + 2, 3) = ActChars Then
                If CInt(Mid(newmoveA, j + 1, 1)) - 1 = SelArr Then
                    Return True
                End If
            End If
        Next
        Return False
EH:     VBeep(0)
    End Function

    'MIRROR SEQUENCE
    Private Sub AutoCP()
        ' Picks a new act code that keeps the first character of ActCode and applies it if it
        ' changed. It then chooses a random KeyList entry and shows that call and the act code in
        ' the key labels, optionally speaking them.
        Dim NewCode As String = ""
        Dim mpar As String = ""
        Dim i As Integer, j As Integer, k As Integer
        Dim NewActCode As String
        Dim car As String = ""
        Dim forced As Boolean = False
        NewActCode = "1300"
        On Error Resume Next
        car = Mid(ActCode, 1, 1)
        Select Case SquForm
            ' These formations always get the 100 arrangement rather than a random one.
            Case 2, 4, 208, 226, 227
                NewActCode = car & "100"
            Case Else
                Randomize()
                ' CInt rounds, so j runs from 0 to 12. Values 1 to 6 pick the 300 arrangement and
                ' 7 to 12 need their ActCol flag. Any other value, or an unset flag, keeps
                ' NewActCode at "1300".
                j = CInt(12 * Rnd)
                Select Case j
                    Case 1, 2, 3, 4, 5, 6
                        NewActCode = car & "300"
                    Case 7
                        If ActCol(5) Then NewActCode = car & "500"
                    Case 8
                        If ActCol(6) Then NewActCode = car & "600"
                    Case 9
                        If ActCol(7) Then NewActCode = car & "310"
                    Case 10
                        If ActCol(8) Then NewActCode = car & "320"
                    Case 11
                        If ActCol(11) Then NewActCode = car & "350"
                    Case 12
                        If ActCol(12) Then NewActCode = car & "360"
                    Case 13
                        NewActCode = car & "301"
                End Select
        End Select
        ' The refresh sequence runs only when the code is four characters and actually differs,
        ' keeping the labels, call list, outs and act mark in step with ActCode.
        If Len(NewActCode) = 4 And NewActCode <> ActCode Then
AC1:        ActCode = NewActCode
            SetActsFromCode(ActCode)
            SyncALabs()
            ListCalls(0)
            CheckOuts(SquForm)
            SetActMark(0)
        End If
        ' With fewer than 11 KeyList entries, the 300 arrangement is forced and reapplied through
        ' AC1, once only.
        If KeyList.Count < 11 AndAlso Not forced Then
            forced = True
            NewActCode = car & "300"
            GoTo AC1
        End If
        ' Tries random KeyList entries until the eight characters at position 83 give a value of
        ' at least 1000. After 31 failures the sub returns without showing a call.
        While True
            If k > 30 Then Exit Sub
            j = CInt((KeyList.Count - 1) * Rnd)
            i = CInt(Mid(KeyList(j), 83, 8))
            If i < 1000 Then k += 1 Else Exit While
        End While
        ' The thousands part is the index into CallArray, cut to three digits. For 234005, k is
        ' 234 and the remainder passed to GetSpeak is 5.
        k = CInt(Int(i / 1000))
        If k > 999 Then k -= CInt(Int(k / 1000)) * 1000
        NewCode = ActCode       'Calls also alter actcode
        ClearKeyFields(1)       'so fix actcode
        LbKeyCmd.Content = Trim(CallArray(k).FullName)
        LbKeyCmd.Tag = CStr(i)
        mpar = GetActNameFromCode(Mid(NewCode, 2, 3), SquForm, False)
        LbKeyAct.Content = mpar
        LbKeyAct.Tag = "%" & NewCode
        LbKeyCmd.Background = Brushes.LightSkyBlue
        ' Speech runs only when the checkbox is ticked and DSpeed is below 136, and LastSpeak is
        ' cleared first.
        If ChkSpeakEnter.IsChecked AndAlso DSpeed < 136 Then
            LastSpeak = ""
            Synthesizer.SpeakAsync(GetSpeak(k, i - (k * 1000), NewCode))
        End If
    End Sub

    'TEST ALL ARRANGEMENTS CANCELLED
    Private Sub AutoTestAll()
        Dim act As String, i As Integer, cmdtext As String = ""
        Dim newmove As Integer
        act = ""
        Dim dwnt As DataSet = New DataSet
        ' Exit Sub keeps normal flow out of the ER1 handler, which reports the MvID and position,
        ' then sets AutoMode to 0.
        On Error GoTo ER1
        Exit Sub
ER1:    Msg = "Error with MvID=" & newmove & "at " & i & "in move string."
        CallMessage(1, 2, 2, "AutoTest", "")
        AutoMode = 0
    End Sub

    'PREFERRED CALLS
    Private Function AutoPreferred() As Boolean
        ' Returns True after pushing one randomly chosen usable preferred call, with its act
        ' entries, onto the stack. It returns False when the list is empty, nothing in Moves
        ' matches, the pick is a repeat, or the act code yields no act IDs.
        Dim i As Integer, listkey As Integer
        Dim ACode As String, dwnt As DataSet = New DataSet
        On Error Resume Next
        Dim cmdtext As String, adwn As OleDbDataAdapter
        Dim SelArr1 As Integer
        Dim FGrp As Integer
        Dim CName As String
        Dim Acts As String
        Dim CID As Integer
        Dim FormID As Integer
        Dim FormGroup As Integer
        Dim j As Integer
        ' Builds one query with an OR term per preferred call: CallIDs 12 and 40 with SquForm 5
        ' give MvID = 12005 or MvID = 40005. The trailing 11-character joiner is cut off before
        ' the semicolon is added.
        cmdtext = "SELECT * FROM Moves WHERE MvID = "
        For i = 0 To PrefList.Items.Count - 1
            cmdtext = cmdtext & CStr(CType(PrefList.Items(i), ListItem).ListItemID * 1000 + SquForm) & " or MvID = "
        Next
        If cmdtext = "SELECT * FROM Moves WHERE MvID = " Then Return False
        If Right(cmdtext, 11) = " or MvID = " Then cmdtext = Mid(cmdtext, 1, Len(cmdtext) - 11) + ";"
        adwn = New OleDbDataAdapter(cmdtext, Connection)
        adwn.Fill(dwnt, "Moves")
        If dwnt.Tables("Moves").Rows.Count = 0 Then Return False
        Dim PrefCalls As List(Of ListItem) = New List(Of ListItem)
        CName = ""
        ACode = ""
        Acts = ""
        'Create a mini-MoveList of the preferred calls which can be done
        For i = 0 To dwnt.Tables("Moves").Rows.Count - 1
            CID = dwnt.Tables("Moves").Rows(i).Item(1) 'CID
            listkey = dwnt.Tables("Moves").Rows(i).Item(0) 'moveid
            Acts = dwnt.Tables("Moves").Rows(i).Item(3).ToString 'acts
            ' These skips use Continue For outside the inner loop, so they drop the whole Moves
            ' row.
            Select Case AutoMode
                Case 2, 3   'Formation Dancer Arrangement - only basic squares, limited callset
                    Select Case CID
                        Case 168, 68, 169, 170, 190, 349, 427, 428, 465, 497, 498, 499 'LH WAVE, RH WAVE, ROLL STRAIGHT, ROLL, RH BK BOX, RH FWD BOX, RK STR WAVE, RK WAVE, CIRC, DBL CIRC, DBL RK ACROSS, RK ACROSS
                            Continue For
                        Case 9, 7, 8, 14, 15, 45, 171, 172, 501, 500, 502, 174, 178, 332, 334, 335, 336, 436, 437, 441, 451 'ALIGN BOX, BOX WV, BOX WV ZOOM, DBL CASTOFF, CASTOFF, BEND LN, CP RH HALF, CP LH HALF, TS RH HALF, TS LH HALF, AS LH HALF, SPLIT BEND LN, IN-OUT RH QTR, HL, ROLL BEND, CROSS RUN, SPLIT CROSS RUN, COLL IN-OUT, COLL WING BEND, ACCORDION, ACCORDION REV
                            Continue For
                    End Select
                Case 4   'Couple Only
                    Select Case CID
                        Case 168
                            ' In Couple Only mode these three calls are usable only while their
                            ' control label's Uid is "1".
                            If ControlLabel168.Uid <> "1" Then Continue For
                        Case 171
                            If ControlLabel171.Uid <> "1" Then Continue For
                        Case 5
                            If ControlLabel5.Uid <> "1" Then Continue For
                    End Select
            End Select

            ' Each X entry in Acts is one variant. The digit after X is its arrangement: 1 is
            ' always accepted, otherwise the digit minus 1 must equal SelArr. Act characters
            ' follow, then a three-digit form group at j+5 and a formation digit at j+9.
            For j = 4 To Len(Acts)
                If Mid(Acts, j, 1) = "X" Then
                    SelArr1 = CInt(Mid(Acts, j + 1, 1))
                    If SelArr1 = 1 OrElse (SelArr1 - 1 = SelArr) Then

                        FGrp = CInt(Mid(Acts, j + 5, 3)) 'Formation/group in TBL form
                        Select Case FGrp
                            Case 0, 999
                                ' This Continue For skips only the current X entry, because the
                                ' inner loop is the nearest For.
                                Continue For
                        End Select
                        FormID = CInt(Mid(Acts, j + 9, 1))
                        CName = Mid(Acts, j + 1, 4)   'CalName in full format ###

                        FormGroup = GetFGroup(FGrp, False)
                        Select Case AutoMode
                            Case 1
                                Select Case FormGroup
                                    Case 2, 3, 4, 5
                                    Case 1
                                        ' In mode 1, form group 1 ends the whole search with
                                        ' False, not just this entry.
                                        Return False
                                End Select
                            Case 2, 3
                                ' Modes 2 and 3 need form group 6 or above.
                                If FormGroup < 6 Then Continue For
                        End Select

                        ' The text packs FGrp, FormGroup and FormID as 3, 2 and 1 digits: FGrp 45,
                        ' group 7 and formation 3 give "045073".
                        PrefCalls.Add(New ListItem(listkey, Format(FGrp, "000") & Format(FormGroup, "00") & Format(FormID, "0"), CName))
                    End If
                End If
            Next
        Next
        If PrefCalls.Count = 0 Then Return False

        Randomize()
        ' CInt rounds, so the first and last entries are drawn about half as often as the others.
        j = CInt((PrefCalls.Count - 1) * Rnd)

        listkey = PrefCalls(j).ListItemID
        CName = PrefCalls(j).ListItemNme.ToString
        ' Dividing the MvID by 1000 gives back the CallID, since each MvID was built as
        ' CallID*1000+SquForm.
        i = CInt(Int(listkey / 1000))   'callID
        If AutoNoRepeat(i, True) Then
            Return False
        End If

        ' The returned code carries two four-digit act IDs. Both being zero means there is
        ' nothing to stack.
        ACode = GetIDFromActCode(CName)
        Dim ActOne As Integer
        ActOne = CInt(Mid(ACode, 1, 4))
        Dim ActTwo As Integer
        ActTwo = CInt(Mid(ACode, 5, 4))
        If ActOne = 0 And ActTwo = 0 Then Return False
        ' The 997 entries are added before the call itself. The second act is added only when it
        ' differs from the first.
        If ActOne > 0 Then AddToStack(ActOne * 1000 + 997, "")
        If ActTwo > 0 And ActTwo <> ActOne Then AddToStack(ActTwo * 1000 + 997, "")
        AddToStack((i * 1000), "")
        Return True
    End Function

#End Region

#Region " LEARNREF "

    'Show Preferred Display
    Private Sub AutoPref_Checked(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles AutoPref.Checked
        ' Shows the preferred-call grid and hides the other two auxiliary grids.
        On Error Resume Next
        GrdMyCallsList.Visibility = Windows.Visibility.Hidden
        GrdMyFormsList.Visibility = Windows.Visibility.Hidden
        GrdPref.Visibility = Windows.Visibility.Visible
    End Sub

    'Hide Preferred Display
    Private Sub AutoPref_Unchecked(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles AutoPref.Unchecked
        ' Unchecking hides all three grids, not just the preferred one.
        On Error Resume Next
        GrdMyCallsList.Visibility = Windows.Visibility.Hidden
        GrdPref.Visibility = Windows.Visibility.Hidden
        GrdMyFormsList.Visibility = Windows.Visibility.Hidden
    End Sub

    'Auto Enter from PrefEnter
    Private Sub AutoShortEnter(ByVal key As Integer)
        ' Treats key as a character code. 13 (Enter) adds the typed name, 8 (Backspace) drops the
        ' last character, digits and capitals are appended, lowercase letters are appended in
        ' upper case, and every other code is ignored.
        Dim sent As String = PrefEnter.Text
        On Error Resume Next
        Select Case key
            Case 13
                PrefAddClick()
            Case 8
                Select Case Len(sent)
                    Case 1
                        sent = ""
                    Case Is > 1
                        sent = Mid(sent, 1, Len(sent) - 1)
                End Select
                PrefEnter.Text = sent
            Case 48 To 57, 65 To 90
                sent = sent & Chr(key)
                PrefEnter.Text = sent
            Case 97 To 122
                sent = sent & UCase(Chr(key))
                PrefEnter.Text = sent
        End Select
    End Sub

    'Add into preferred list
    Private Sub PrefAdd_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles PrefAdd.Click
        PrefAddClick()
    End Sub

    ''' <summary>
    ''' Adds the typed short name only when it has at least two characters, the list holds fewer
    ''' than 12 entries, it is not already listed, and a call in CallArray has that ShortName. Every
    ''' other outcome beeps.
    ''' </summary>
    Private Sub PrefAddClick()
        Dim c As String = PrefEnter.Text, i As Integer
        On Error Resume Next
        If Len(c) > 1 And PrefList.Items.Count < 12 Then
            For i = 0 To PrefList.Items.Count - 1
                If CType(PrefList.Items(i), ListItem).ListItemNme.ToString = c Then VBeep(5) : Exit Sub
            Next
            For i = 0 To CallArray.Count - 1
                If CallArray(i).ShortName = c Then
                    ' The stored ID is CallID, which AutoPreferred multiplies by 1000 before adding
                    ' SquForm.
                    PrefList.Items.Add(New ListItem(CallArray(i).CallID, "", c))
                    PrefEnter.Text = ""
                    Exit Sub
                End If
            Next
        End If
        VBeep(5)
    End Sub

    'Del from Preferred
    Private Sub PrefRem_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles PrefRem.Click
        On Error Resume Next
        ' With no selection (index -1) it beeps instead of removing.
        If PrefList.SelectedIndex > -1 Then PrefList.Items.RemoveAt(PrefList.SelectedIndex) Else VBeep(5)
    End Sub

    'Close Preferred Display
    Private Sub PrefClose_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles PrefClose.Click
        On Error Resume Next
        GrdPref.Visibility = Windows.Visibility.Hidden
    End Sub

#End Region

#Region " MYCALLS "

    ''' <summary>
    ''' Lists each .ccl file in the Archive folder under crtdir, showing the file name and passing
    ''' the text from BaseFile.ReadBaseFile as the item's second argument.
    ''' </summary>
    Private Sub AutoMyCalls_Checked(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles AutoMyCalls.Checked
        On Error Resume Next
        GrdPref.Visibility = Windows.Visibility.Hidden
        GrdMyFormsList.Visibility = Windows.Visibility.Hidden
        GrdMyCallsList.Visibility = Windows.Visibility.Visible
        Dim subdir As String = crtdir & "Archive"
        Dim i As Integer, fil As String, j As String = ""
        Dim MyCallsFiles As List(Of String) = New List(Of String)
        ' IsLoad stays True while the combo box is refilled. When files are found it is set False
        ' just before SelectedIndex is set to 0, so that change happens with IsLoad False.
        IsLoad = True
        ComAutoMyCalls.Items.Clear()

        If My.Computer.FileSystem.DirectoryExists(subdir) Then
            For Each fils As String In My.Computer.FileSystem.GetFiles(subdir, FileIO.SearchOption.SearchTopLevelOnly, "*.ccl")
                j = BaseFile.ReadBaseFile(fils)
                ' Strips the folder and separator, then the four-character .ccl extension, and
                ' pads the name to 30 characters so it fills a fixed field ahead of the file text.
                fil = Mid(fils, Len(subdir) + 2)
                fil = Mid(fil, 1, Len(fil) - 4).PadRight(30)
                MyCallsFiles.Add(fil & j)
            Next
        End If
        Select Case MyCallsFiles.Count
            Case 0
                ' With no files, a single placeholder entry is shown and no item is selected.
                ComAutoMyCalls.Items.Add(New ListItem(0, "", "No MyCalls List found"))
            Case Else
                ' Sorting the combined strings orders the list by file name, since the name fills
                ' the first 30 characters; each entry is then split back at position 31.
                MyCallsFiles.Sort()
                For i = 0 To MyCallsFiles.Count - 1
                    fil = Trim(Mid(MyCallsFiles(i), 1, 30))
                    ComAutoMyCalls.Items.Add(New ListItem(0, Mid(MyCallsFiles(i), 31), fil))
                Next
                IsLoad = False
                ComAutoMyCalls.SelectedIndex = 0
        End Select
        IsLoad = False
    End Sub

    Private Sub AutoMyCalls_Unchecked(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles AutoMyCalls.Unchecked
        'ENSURES ONLY ONE AUXILLIARY WINDOW OPEN AT A TIME
        On Error Resume Next
        GrdPref.Visibility = Windows.Visibility.Hidden
        GrdMyFormsList.Visibility = Windows.Visibility.Hidden
        GrdMyCallsList.Visibility = Windows.Visibility.Hidden
    End Sub

    'Close MyCallsList
    Private Sub MyCallsClose_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles MyCallsClose.Click
        On Error Resume Next
        GrdMyCallsList.Visibility = Windows.Visibility.Hidden
    End Sub

#End Region

End Class
