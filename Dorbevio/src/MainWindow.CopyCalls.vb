' Manages the user's saved lists and copies call and voice-command names to the clipboard as plain
' text. Deleting a list confirms through the shared Msg/CallMessage/MsgCode exchange, runs a
' cross-check, removes the file and then the combo entry, and MyNameExists tests a name against
' the combo and the Archive folder. CopyVoiceCommands reads fixed-width LongList records, and
' BtCopyCalls_Click builds its list from one of four sources: a database query in teaching order,
' the whole CallArray, the Moves table for a formation, or the KeyList for the current active.
' CopyFiltered is the shared gate that drops calls from the last three sources, and InitVars puts
' control tags and the ActCol and ActShort arrays into a starting state.
Imports System.Data.OleDb
Imports System.Windows

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Deletes the selected user list in a fixed order: confirm, cross-check, delete the file, then
    ''' remove the entry from the combo and clear the form. The combo entry is only removed once the
    ''' file step has not returned 1, so a failed delete leaves the list visible.
    ''' </summary>
    Private Sub BtMyDelete_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles BtMyDelete.Click
        Dim Nme As String = ""
        Dim Ext As String = ""
        Dim Ind As Integer = ComMyLists.SelectedIndex

        ' With On Error Resume Next, a failing statement is skipped. If the cast on the next lines
        ' fails, for example, Nme keeps its initial value and the empty-name check below stops the
        ' handler.
        On Error Resume Next
        'SelectionChanged event handler adds a line resulting in SelectedIndex = -1
        If Ind = -1 Then Exit Sub

        Nme = CType(ComMyLists.Items(Ind), ListItem).ListItemNme

        'Not sure this can happen but just in case
        If Nme = "" Then
            VBeep(5)
            Exit Sub
        End If

        ' Msg must be filled before CallMessage is called, because the reply comes back through
        ' MsgCode and a value of 3 ends the handler without deleting anything.
        Msg = "Delete '" & Nme & "'?"
        CallMessage(2, 12, 4, "Delete List", "")
        If MsgCode = 3 Then Exit Sub

        'If list is in use (in custom lib for instance), can't delete it
        If MyCrossCheckFailed(CType(ComMyLists.Items(Ind), ListItem).ListItemTag, CurrentMode) Then Exit Sub

        ' The file extension follows the mode: 1 gives ccl and 2 gives cfl. Any other mode leaves
        ' Ext at its initial value, and DeleteFile is still called with it.
        Select Case CurrentMode()
            Case 1 : Ext = "ccl"
            Case 2 : Ext = "cfl"
        End Select

        If DeleteFile(Ext, Nme) = 1 Then Exit Sub

        ' IsLoad is raised only around RemoveAt, which changes the combo's selection, and it is
        ' lowered again before MyClear runs.
        IsLoad = True
        ComMyLists.Items.RemoveAt(Ind)
        IsLoad = False
        MyClear(CurrentMode, False)

    End Sub

    ''' <summary>
    ''' Returns True, after showing a message, when nme matches the name of any combo item other
    ''' than the one at ind, or when an Archive file of that name exists with either extension.
    ''' Passing the index of the list being renamed lets it keep its own name. Passing -1 compares
    ''' against every item, because the loop index is never -1. The Archive check runs whatever ind
    ''' is.
    ''' </summary>
    Private Function MyNameExists(ByVal nme As String, ByVal ind As Integer) As Boolean
        'Check both ARCHIVE and ComMyLists for name

        Dim I As Integer

        On Error Resume Next

        For I = 0 To ComMyLists.Items.Count - 1
            If I = ind Then Continue For
            If CType(ComMyLists.Items(I), ListItem).ListItemNme = nme Then GoTo NameExists
        Next

        If My.Computer.FileSystem.FileExists(crtDir & "Archive\" & nme & ".ccl") Then GoTo NameExists
        If My.Computer.FileSystem.FileExists(crtDir & "Archive\" & nme & ".cfl") Then GoTo NameExists

        Return False

' Both the combo loop and the two file checks jump here, so every kind of match shows the same
' message and returns True.
NameExists:
        Msg = "'" & nme & "' already exits."
        CallMessage(2, 2, 2, "My List", "")
        Return True

    End Function

    Private Sub BtCopyVoiceCalls_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles BtCopyVoiceCalls.Click
        On Error Resume Next
        CopyVoiceCommands(1)
    End Sub

    Private Sub BtCopyVoiceActs_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles BtCopyVoiceActs.Click
        On Error Resume Next
        CopyVoiceCommands(0)
    End Sub

    ''' <summary>
    ''' Each LongList entry is read as a fixed-width record: columns 1 to 50 hold the command text
    ''' and columns 51 to 54 a numeric code. Codes below 1100 go to the calls list and all others to
    ''' the actives list. For example, a record whose code is 1050 is copied only in Mode 1, and one
    ''' whose code is 1200 only in Mode 0. Each text is trimmed and lowercased before it is added.
    ''' </summary>
    Private Sub CopyVoiceCommands(ByVal Mode As Integer)
        ' Mode = 0: Acts
        ' Mode = 1: Calls
        ' Doesn't handle names as alternate set doesn't include them

        Dim I As Integer
        ' The clipboard text is built apart from the shared Msg used with CallMessage, so any
        ' pending message text is left alone.
        Dim ClipText As String = ""

        On Error Resume Next

        Select Case Mode
            Case 0 : ClipText = "LIST OF ALL VOICE COMMANDS FOR ACTIVES, INCLUDING ALIAS" & vbCrLf & vbCrLf
            Case 1 : ClipText = "LIST OF ALL VOICE COMMANDS FOR CALLS, INCLUDING ALIAS" & vbCrLf & vbCrLf
        End Select

        For I = 0 To LongList.Count - 1

            Select Case CInt(Mid$(LongList(I), 51, 4))
                Case Is < 1100
                    If Mode = 1 Then ClipText &= LCase(Trim$(Mid$(LongList(I), 1, 50))) & vbCrLf
                Case Else
                    If Mode = 0 Then ClipText &= LCase(Trim$(Mid$(LongList(I), 1, 50))) & vbCrLf
            End Select
        Next

        ' With an empty LongList, only the two header lines are copied.
        Clipboard.SetText(ClipText)

        VBeep(4)

    End Sub

    ''' <summary>
    ''' Builds a header plus one line per call and puts them on the clipboard. The option buttons
    ''' choose the source: teaching order from the Calls table, every call in CallArray, calls from
    ''' the Moves table for the current formation or its family, or calls from the KeyList for the
    ''' current active. The checkboxes add the My-list filter and the short-name column.
    ''' </summary>
    Private Sub BtCopyCalls_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles BtCopyCalls.Click
        ' Create list of calls in program
        ' (LEVEL | FAM | MY CALLS | MY FORMS)

        Dim CallID, CGroup As Integer
        Dim AllOnly, MyOnly, MyFormsOnly As Boolean
        Dim TempList As List(Of String) = New List(Of String)
        Dim Index As Integer
        Dim KTempAdapter As OleDbDataAdapter
        Dim KTempDS As DataSet, QDS As DataSet
        Dim CurrentForm As Integer
        Dim Selection As String
        Dim SquCurrentGroup As Integer, SquFirstGroup As Integer, SquFirstForm As Integer
        Dim QxLead As Integer
        Dim TeachPos As Integer
        Dim KeepCall As Boolean
        Dim SubFilter As String
        Dim FilterText As String
        Dim CopyText As String
        Dim TheSQL As String

        Dim CurrentFull As Integer
        Dim ShortFill As Boolean
        ' Lst has indices 0 to 8. Only 1 to 8 are created, one bucket per single-digit CGroup, and
        ' index 0 is never used.
        Dim Lst(8) As List(Of String)
        Dim J As Integer
        Dim FormSort As List(Of String) = New List(Of String)
        Dim LstInd As Integer

        AllOnly = True
        SubFilter = ""
        FilterText = ""
        KTempDS = New DataSet
        QDS = New DataSet
        CopyText = ""
        TheSQL = ""

        On Error Resume Next

        ' Every path below depends on HexMode being -1, and any other value stops the handler
        ' before any query runs.
        If HexMode <> -1 Then
            Msg = "This feature is for normal SQUARE mode only."
            CallMessage(1, 2, 2, "", "Copy Calls")
            Exit Sub
        End If

        If OptCopyCallsTO.IsChecked = True Then
            ' The query limits rows to levels 1 to 4 and orders them by Index, so the rows arrive
            ' in teaching order. Column 2 is read as the teaching position and column 3 as QxLead.
            TheSQL = "SELECT CallID, CGroup, Index, TO FROM Calls WHERE CGroup < 5 AND Var > -1 AND Hex < 2 ORDER BY Index ASC;"
            KTempAdapter = New OleDbDataAdapter(TheSQL, Connection)
            KTempAdapter.Fill(KTempDS, "Calls")
            'Doesn't matter what value SquCurrentGroup has as long as its different from Move.CGroup for the first call
            SquCurrentGroup = 0
            For Index = 0 To KTempDS.Tables("Calls").Rows.Count - 1
                CallID = CInt(KTempDS.Tables("Calls").Rows(Index).Item(0))
                CGroup = CInt(KTempDS.Tables("Calls").Rows(Index).Item(1))
                QxLead = 0
                If IsDBNull(KTempDS.Tables("Calls").Rows(Index).Item(3)) = False Then
                    QxLead = CInt(KTempDS.Tables("Calls").Rows(Index).Item(3))
                End If
                If IsDBNull(KTempDS.Tables("Calls").Rows(Index).Item(2)) = True Then Continue For
                TeachPos = CInt(KTempDS.Tables("Calls").Rows(Index).Item(2))
                If TeachPos < 1 Then Continue For
                ' CallGroups holds one flag character per level, and a call is kept only when the
                ' character at its CGroup position is "1". For example, with "1" at positions 1
                ' and 2 only, level 3 and level 4 rows are dropped here.
                If Mid(CallGroups, CGroup, 1) <> "1" Then Continue For

                ' A header is added only when CGroup rises above the last group seen. Because rows
                ' are ordered by Index and not by CGroup, a later level-1 row after a level-2 row
                ' gets no new header. For groups 1, 1, 2, 1, the last call appears under PLUS.
                If SquCurrentGroup < CGroup Then
                    Select Case CGroup
                        Case 1 : FormSort.Add("--- MAINSTREAM -----------------------------------")
                        Case 2 : FormSort.Add("--- PLUS -----------------------------------------")
                        Case 3 : FormSort.Add("--- A 1 ------------------------------------------")
                        Case 4 : FormSort.Add("--- A 2 ------------------------------------------")
                    End Select
                    SquCurrentGroup = CGroup
                End If

                'Standardize for QxLead>0
                If QxLead > 0 Then
                    FormSort.Add("  " & CallArray(CallID).Spoken)
                Else
                    FormSort.Add(CallArray(CallID).Spoken)
                End If
            Next

        Else
            LastListCalls = ""
            ListCalls(0)
            If ChkCopyCallsMy.IsChecked = True Then

                ' The My filter needs at least one of the two My checkboxes. The chosen list
                ' names, each indented three spaces, become the FILTERED BY part of the header.
                If ChkMyCalls.IsChecked = False And ChkMyForms.IsChecked = False Then
                    Msg = "Please select or create a Call List and/or Formation List in 'LEARN' and try again."
                    CallMessage(1, 2, 2, "", "Copy Calls")
                    Exit Sub
                End If

                If ChkMyCalls.IsChecked = True And ChkMyForms.IsChecked = True Then
                    SubFilter = Space(3) & MyCalls & vbCrLf & Space(3) & MyForms
                ElseIf ChkMyCalls.IsChecked = True Then
                    SubFilter = Space(3) & MyCalls
                Else
                    SubFilter = Space(3) & MyForms
                End If
                MyOnly = True
            End If
            If ChkMyForms.IsChecked = True Then MyFormsOnly = True
            If ChkCopyCallsShorts.IsChecked = True Then ShortFill = True
        End If

        ' The extra wait line is added only for the formation option with the family box checked.
        ' A MsgCode of 1 after the prompt cancels the copy.
        Msg = "Going to copy the list of calls to the Clipboard."
        If OptCopyCallsForm.IsChecked = True And ChkCopyCallsFam.IsChecked = True Then Msg = Msg & vbCrLf & "   This may take some time. Please wait until you see the green flash."
        Msg = Msg & vbCrLf & vbCrLf & "You can then paste the list into a text document" & vbCrLf & "using 'Ctrl' & 'V'"
        CallMessage(1, 3, 2, "", "Copy Calls")
        If MsgCode = 1 Then Exit Sub

        ' The teaching-order list was fully built before the prompt, so this path only joins
        ' FormSort under its title and returns.
        If OptCopyCallsTO.IsChecked = True Then
            CopyText = "TEACHING ORDER" & vbCrLf & vbCrLf
            For Index = 0 To FormSort.Count - 1
                CopyText = CopyText & FormSort(Index) & vbCrLf
            Next
            Clipboard.SetText(CopyText)
            PrgOn(False)
            VBeep(4)
            Exit Sub
        End If

        PrgOn(True)
        If OptCopyCallsAll.IsChecked = True Then
            If AllOnly = True Then
                FilterText = "ALL CALLS A-Z"
            Else
                FilterText = "ALL CALLERLAB PROGRAM CALLS IN TEACHING ORDER"
            End If
            If SubFilter <> "" Then FilterText = FilterText & " FILTERED BY" & vbCrLf & SubFilter
            'Add calls to list and Sort
            For Index = 0 To CallArray.Count - 1
                ' CGroup is the call's group and is prefixed to the text so the group can be
                ' recovered after sorting.
                CGroup = CallArray(Index).CGroup
                CallID = CallArray(Index).CallID
                ' Entries with Program = -1 or an empty Spoken never appear in any list.
                If CallArray(Index).Program = -1 Or CallArray(Index).Spoken = "" Then
                    Continue For
                End If
                If CopyFiltered(CallID, CGroup, MyOnly) = True Then Continue For
                If ShortFill = True Then
                    ' PadRight pads ShortName to 14 columns so the Spoken names line up. A ShortName longer
                    ' than 14 is not cut, and that line's name shifts right.
                    CopyText = CallArray(Index).ShortName.PadRight(14) & CallArray(Index).Spoken
                Else
                    CopyText = CallArray(Index).Spoken
                End If
                ' Each entry gets its CGroup digit as a prefix so its level survives the sort. For
                ' example, CGroup 2 and "Swing Thru" become "2Swing Thru". CopyFiltered has
                ' already rejected groups 0, 5, 6 and above 8, so the prefix is always one digit.
                If AllOnly = True Then TempList.Add(CGroup & CopyText)
            Next
            'Add call from each Teaching Level and Sort the levels
            TempList.Sort()
            For Index = 1 To 8
                Lst(Index) = New List(Of String)
            Next
            For Index = 0 To TempList.Count - 1
                ' The first character selects the bucket and the rest of the string is stored. In
                ' the example above, "Swing Thru" goes into Lst(2).
                LstInd = CInt(Mid$(TempList(Index), 1, 1))
                Lst(LstInd).Add(Mid$(TempList(Index), 2))
            Next
            TempList.Clear()
            ' Buckets are emitted in order 1 to 8, each sorted and headed. Buckets 5 and 6 have no
            ' header, but CopyFiltered keeps them empty.
            For Index = 1 To 8
                Lst(Index).Sort()
                If Lst(Index).Count > 0 Then
                    'Add Teaching Level Headers
                    Select Case Index
                        Case 1 : TempList.Add("--- MAINSTREAM -----------------------------------")
                        Case 2 : TempList.Add("--- PLUS -----------------------------------------")
                        Case 3 : TempList.Add("--- A 1 ------------------------------------------")
                        Case 4 : TempList.Add("--- A 2 ------------------------------------------")
                        Case 7 : TempList.Add("--- EXTRA CALLS ----------------------------------")
                        Case 8 : TempList.Add("--- CUSTOM CALLS ---------------------------------")
                    End Select
                    'Just copy the list over
                    For CurrentFull = 0 To Lst(Index).Count - 1
                        If AllOnly = True Then
                            TempList.Add(Lst(Index)(CurrentFull))
                        Else
                            TempList.Add(Mid$(Lst(Index)(CurrentFull), 7))
                        End If
                    Next
                End If
            Next

        ElseIf OptCopyCallsForm.IsChecked = True Then
            'Get form and arr group. Select list of calls by level
            SquFirstGroup = GetFGroup(SquForm, False)
            ' GetFormName's result is read as two 20-character fields: characters 1 to 20 and 21
            ' to 40. A family request uses only the second field and sets SquFirstForm to 0, so
            ' any form in the same group matches. Otherwise both fields are used, and only SquForm
            ' itself matches.
            CopyText = GetFormName(SquForm, False)
            If ChkCopyCallsFam.IsChecked = True Then
                FilterText = "CALLS FROM " & Trim$(Mid$(CopyText, 21, 20)) & " FAMILY"
                SquFirstForm = 0
            Else
                FilterText = "CALLS FROM " & Trim$(Mid$(CopyText, 1, 20)) & " " & Trim$(Mid$(CopyText, 21, 20))
                SquFirstForm = SquForm
            End If
            If MyOnly = True Then
                FilterText = FilterText & vbCrLf & "FILTERED BY" & vbCrLf & SubFilter
            End If
            TheSQL = "SELECT CallID, FormID, Move FROM Moves ORDER BY MvID ASC;"
            KTempAdapter = New OleDbDataAdapter(TheSQL, Connection)
            KTempAdapter.Fill(QDS, "Moves")
            ' Each Moves row must pass CopyFiltered, and its FormID must be in the same nonzero
            ' formation group as SquForm. When a specific form was asked for, the FormID must also
            ' be that form.
            For Index = 0 To QDS.Tables("Moves").Rows.Count - 1
                CallID = CInt(QDS.Tables("Moves").Rows(Index).Item(0))
                CGroup = CallArray(CallID).CGroup
                If CopyFiltered(CallID, CGroup, MyOnly) = True Then Continue For
                CurrentForm = CInt(QDS.Tables("Moves").Rows(Index).Item(1))
                SquCurrentGroup = GetFGroup(CurrentForm, False)
                'Same FormGroup and form group not undefined
                If SquCurrentGroup <> SquFirstGroup Or SquCurrentGroup = 0 Then Continue For
                'Use SquForm if requested
                If SquFirstForm > 0 And SquFirstForm <> CurrentForm Then Continue For
                'Check for Formations in Selection
                KeepCall = True
                ' The starting formation's flag in MyFormsList must not be "0". The Move text is
                ' then scanned from position 4. Each "X" at position p is followed by a
                ' three-digit formation ID at p+5 to p+7, and the call is kept if any such ID is
                ' flagged "1". For example, with an X at position 5, characters 10 to 12 "012"
                ' give ID 12.
                If MyFormsOnly = True Then
                    If Mid$(MyFormsList, CurrentForm, 1) = "0" Then Continue For
                    'Followup call
                    KeepCall = False
                    Selection = QDS.Tables("Moves").Rows(Index).Item(2).ToString
                    For LstInd = 4 To Len(Selection)
                        If Mid$(Selection, LstInd, 1) = "X" Then
                            J = CInt(Mid$(Selection, LstInd + 5, 3))
                            If Mid$(MyFormsList, J, 1) = "1" Then
                                KeepCall = True
                                Exit For
                            End If
                        End If
                    Next
                End If

                If KeepCall = True Then
                    If ShortFill = True Then
                        CopyText = CallArray(CallID).ShortName.PadRight(14) & CallArray(CallID).Spoken
                    Else
                        CopyText = CallArray(CallID).Spoken
                    End If
                    If AllOnly = True Then
                        TempList.Add(CopyText)
                    Else
                        'just for the sort
                        TempList.Add(Format(FormSort(CallID), "000000") & CopyText)
                    End If
                End If
            Next
            TempList.Sort()
            If AllOnly = False Then
                'Truncate the TO 
                For Index = 0 To TempList.Count - 1
                    TempList(Index) = Mid$(TempList(Index), 7)
                Next
            End If
            ' The same call can come from several Moves rows, so identical lines are removed after
            ' sorting.
            TempList = TempList.Distinct().ToList
        ElseIf OptCopyCallsFASR.IsChecked = True Then
            ' The header names the current formation, the selected arrangement, and the active
            ' named by ActCode without its first character.
            Selection = GetFormName(SquForm, False)
            Selection = Trim$(Mid$(Selection, 1, 20)) & " " & Trim$(Mid$(Selection, 21, 20))
            FilterText = "CALLS FROM " & Selection & " / " & GetArrName(SelArr) & " ARR."
            FilterText = FilterText & vbCrLf & GetActNameFromCode(Mid$(ActCode, 2), SquForm, False) & " ACTIVE"
            If MyOnly = True Then
                FilterText = FilterText & vbCrLf & "FILTERED BY" & vbCrLf & SubFilter
            End If
            'Get all valid active calls allowing construction of Active Menu
            For Index = 0 To KeyList.Count - 1
                ' KeyList entries are fixed-width. With MyOnly, only entries whose columns 83 and
                ' 84 are "00" are considered. The call ID is read from columns 85 to 87, and an ID
                ' of 0 is skipped. Unlike the formation path, no duplicate removal is done, so a
                ' call found in several entries is listed each time.
                If MyOnly = True And Mid$(KeyList(Index), 83, 2) <> "00" Then Continue For
                CallID = CInt(Mid$(KeyList(Index), 85, 3))
                If CallID = 0 Then Continue For
                If MyOnly = True Then
                    ' InMyCalls is the same flag CopyFiltered checks for MyOnly. This branch does not
                    ' call CopyFiltered, so the level and call ID exclusions there do not apply.
                    If CallArray(CallID).InMyCalls = False Then Continue For
                End If
                If ShortFill = True Then
                    CopyText = CallArray(CallID).ShortName.PadRight(14) & CallArray(CallID).Spoken
                Else
                    CopyText = CallArray(CallID).Spoken
                End If
                If AllOnly = True Then
                    TempList.Add(CopyText)
                Else
                    'Just for the sort
                    TempList.Add(Format(FormSort(CallID), "000000") & CopyText)
                End If
            Next

            TempList.Sort()
            If AllOnly = False Then
                'Truncate the TO and len of CGroup
                For Index = 0 To TempList.Count - 1
                    TempList(Index) = Mid$(TempList(Index), 7)
                Next
            End If
        End If

        ' The final text is the header, a blank line, and then one line per TempList entry in its
        ' current order.
        CopyText = FilterText & vbCrLf & vbCrLf
        For Index = 0 To TempList.Count - 1
            CopyText = CopyText & TempList(Index) & vbCrLf
        Next

        Clipboard.SetText(CopyText)
        PrgOn(False)
        VBeep(4)
    End Sub

    ''' <summary>
    ''' Returns True when a call must be left out, checking in this order: group 0, 5, 6 or above 8;
    ''' a level not enabled in CallGroups; with MyOnly, a call not marked InMyCalls; IDs 950 to 959
    ''' or above 997; ID 987 unless the PLUS or advanced box is checked; and, with MyOnly, IDs 981
    ''' to 986. For example, ID 983 with MyOnly gives 983 - 981 = 2, which is in range 0 to 5, so it
    ''' returns True.
    ''' </summary>
    Private Function CopyFiltered(ByVal CallID As Integer, ByVal CGroup As Integer, ByVal MyOnly As Boolean) As Boolean
        'True if call does not pass conditions to be listed

        On Error Resume Next

        'Don't report calls not in sequence or deleted
        Select Case CGroup
            Case 0, 5, 6, Is > 8 : Return True
        End Select

        'Don't report calls beyond current chosen level
        If Mid$(CallGroups, CGroup, 1) <> "1" Then Return True

        If MyOnly And Not CallArray(CallID).InMyCalls Then Return True

        'Don't report CHOOSE ANY, CHANGE DIRECTION, etc. if asked
        Select Case CallID
            Case 950 To 959, Is > 997 : Return True
        End Select

        ' ID 987 is just past the 981 to 986 range below, so it is governed only by this checkbox
        ' test and not by MyOnly.
        If CallID = 987 Then
            If Not ChkPLUS.IsChecked And Not AdvanceCallsCheckBox.IsChecked Then Return True
        End If

        'Users example sheets will be better without PARTS
        If MyOnly = True Then
            Select Case CallID - 981
                Case 0 To 5 : Return True
            End Select
        End If

        Return False

    End Function

    ''' <summary>
    ''' Puts the state held in control Tag and Uid strings back to its starting values, creates the
    ''' seven BackList lists, and fills ActCol and ActShort. ActCol entries 1 to 10 are left as they
    ''' are.
    ''' </summary>
    Private Sub InitVars()
        On Error Resume Next

        MainTimer.Tag = "0"

        BtRoutRestore.Tag = "-1"

        GrdRevForm.Tag = "0"
        GrdRevMode.Tag = ""
        ChkRevFlip.Tag = "0"
        LstRevCalls.Tag = ""
        BtRevCall.Tag = "0"

        ComMyLists.Uid = "" 'Disable Form
        ComMyLists.Tag = ""
        BtMySave.Tag = ""

        BackInd = -1
        ' BackInd starts at -1 with every one of the lists 0 to 6 empty, so no BackList entry
        ' exists yet.
        For X As Integer = 0 To 6
            BackList(X) = New List(Of ListItem)
        Next

        BtSaveColors.Tag = ""
        BtRevertColors.Tag = ""

        ScrollLab1.Content = ""
        ScrollLab2.Content = ""

        MemberLabelOne.Tag = ""
        MemberLabelTwo.Tag = ""
        MemberLabelThree.Tag = ""
        MemberLabelFour.Tag = ""

        LstCMForms.Tag = "0"

        'Used in Database
        ActCol(0) = 2
        'Fixed Colors
        ActCol(11) = 1
        ActCol(12) = 1
        ActCol(13) = 1
        ActCol(14) = 1
        ActCol(15) = 1
        ActCol(16) = 1
        ActCol(17) = 1

        ' ActShort takes its texts from the label captions, so index order follows these labels
        ' and mixes App, Active and Primary labels. If a label's Content is Nothing, ToString
        ' fails and On Error Resume Next skips that assignment, leaving the previous entry in
        ' place.
        ActShort(0) = AppLabelZero.Content.ToString
        ActShort(1) = AppLabelOne.Content.ToString
        ActShort(2) = AppLabelTwo.Content.ToString
        ActShort(3) = AppLabelThree.Content.ToString
        ActShort(4) = AppLabelFour.Content.ToString
        ActShort(5) = ActiveLabelOne.Content.ToString
        ActShort(6) = ActiveLabelTwo.Content.ToString
        ActShort(7) = AppLabelSeven.Content.ToString
        ActShort(8) = AppLabelEight.Content.ToString
        ActShort(9) = AppLabelNine.Content.ToString
        ActShort(10) = AppLabelTen.Content.ToString
        ActShort(11) = ActiveLabel11.Content.ToString
        ActShort(12) = ActiveLabel12.Content.ToString
        ActShort(13) = PrimaryLabel13.Content.ToString
        ActShort(14) = PrimaryLabel14.Content.ToString
        ActShort(15) = ActiveLabel15.Content.ToString
        ActShort(16) = ActiveLabel16.Content.ToString
        ActShort(17) = ActiveLabel17.Content.ToString
    End Sub

End Class
