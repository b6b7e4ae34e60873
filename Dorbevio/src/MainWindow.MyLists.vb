' Manages user-defined lists of calls (mode 1) and formations (mode 2), each held as a string of
' flag characters in which the character at position N belongs to the call or formation whose ID
' is N, and stored as .ccl or .cfl files in the Archive folder. MyFiles fills ComMyLists with the
' stored lists, or offers a new all-"1" list; MyCallsLoad and MyFormsLoad turn a list string into
' grouped checkboxes in LstMy, which MyMarkCalls and MyChecked edit and MyGetList reads back into
' a string. MySaveList writes that string to disk and MyApplyList pushes it into CallArray or
' MyFormsList. IsLoad is raised around programmatic changes so the selection and check handlers
' ignore them, a LightSalmon BtMySave background is the unsaved-changes flag, BtMySave.Tag "N"
' marks a list never saved, and ComMyLists.Tag holds the current list's name.
Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "Declarations"

#End Region


#Region "My Lists"

    ''' <summary>
    ''' Leaves the list editor. With no lists it clears; otherwise, when Save is requested and
    ''' changes are pending, the MySaveList result decides: 0 clears, 1 aborts with the panels still
    ''' open, 2 applies the list.
    ''' </summary>
    Private Sub MyClose(ByVal Save As Boolean)
        On Error Resume Next
        If ComMyLists.Items.Count = 0 Then
            MyClear(CurrentMode, True)
        Else
            ' The Is test compares the brush by reference against the same Brushes.LightSalmon
            ' object that this file assigns to mark a change.
            If Save And BtMySave.Background Is Brushes.LightSalmon Then
                Select Case MySaveList(CurrentMode)
                    Case 0
                        MyClear(CurrentMode, False)
                    Case 1
                        Exit Sub
                    Case 2
                        MyApplyList(CurrentMode)
                End Select
            Else
                MyApplyList(CurrentMode)
            End If
        End If
        GrdMyCalls.Visibility = Windows.Visibility.Hidden
        GrdExplore.Visibility = Windows.Visibility.Hidden
        MyFlagOnOff()
        GetShadows("")
        GetShadows("C")

    End Sub

    ''' <summary>
    ''' Returns False only when the archive holds no list of this type and the user declines to
    ''' start one; the currently used name (MyCalls or MyForms) is preselected if it is found.
    ''' </summary>
    Private Function MyFiles(ByVal mode As Integer) As Boolean
        Dim FilePattern As String = ""
        Dim filespec As String = CRTDIR & "Archive"

        Dim Nme As String = ""
        Dim Lst As String = ""
        Dim ListName As String = ""
        Dim Sel As Integer
        Dim i As Integer
        Dim Test As Boolean
        Dim List As New List(Of String)
        Dim ListType As String = ""
        Sel = 0
        On Error Resume Next
        ' IsLoad suppresses the selection handlers while the combo boxes are refilled.
        IsLoad = True
        Select Case mode
            Case 1
                FilePattern = "*.ccl"
                ListName = MyCalls
                ListType = "Call List"
                ComMyArrs.Visibility = Windows.Visibility.Hidden
                OptMyCalls.IsChecked = True
                OptMyForms.IsChecked = False
                GrdMyCalls.Background = Brushes.AliceBlue
            Case 2
                FilePattern = "*.cfl"
                ListName = MyForms
                ListType = "Formation List"
                If ComMyArrs.Items.Count < 1 Then
                    ' The ListItemID of each arrangement entry is the digit later stored at
                    ' position 301 of a formation list.
                    ComMyArrs.Items.Add(New ListItem(6, "", "ALL ARR"))
                    ComMyArrs.Items.Add(New ListItem(4, "", "NO BOY/GIRL"))
                    ComMyArrs.Items.Add(New ListItem(2, "", "NO ARKY"))
                    ComMyArrs.SelectedIndex = 0
                End If
                ComMyArrs.Visibility = Windows.Visibility.Visible
                OptMyForms.IsChecked = True
                OptMyCalls.IsChecked = False
                GrdMyCalls.Background = Brushes.SeaShell
        End Select
        ComMyLists.Items.Clear()
        If My.Computer.FileSystem.DirectoryExists(filespec) Then
            For Each foundFile As String In My.Computer.FileSystem.GetFiles _
                (filespec, FileIO.SearchOption.SearchTopLevelOnly, FilePattern)
                Lst = BaseFile.ReadBaseFile(foundFile)
                ' Len(filespec)+2 skips the folder and its separator, then the last 4 characters
                ' (the dot and extension) are dropped; e.g. "...Archive\Basic.ccl" gives "Basic"
                ' padded to 30, so the name fills columns 1-30 and the list content starts at
                ' column 31.
                Nme = Mid(foundFile, Len(filespec) + 2)
                Nme = Mid(Nme, 1, Len(Nme) - 4).PadRight(30)
                List.Add(Nme & Lst)
            Next
        End If
        Select Case List.Count
            Case 0
                Msg = ""
                ' MsgCode 3 from the prompt below is taken as declining a new list.
                If ListName <> "" Then Msg = "'" & ListName & "' has not been found in the archive." & vbCrLf & vbCrLf
                Msg = Msg & "Do you want to start a new " & ListType & "?"
                CallMessage(2, 12, 4, "New List", "")
                If MsgCode = 3 Then Return False
                Select Case mode
                    Case 1
                        MyCalls = "New Call List"
                        ListName = MyCalls
                        ' A new call list has 600 "1" characters, so every call starts selected.
                        For i = 1 To 600
                            Lst = Lst & "1"
                        Next
                        Call MyCallsLoad(Lst)
                        BtMySave.Tag = "N"
                    Case 2
                        MyForms = "New Formation List"
                        ListName = MyForms
                        ' A new formation list has 300 "1" flags plus "6" at position 301, the
                        ' ListItemID of "ALL ARR".
                        For i = 1 To 300
                            Lst = Lst & "1"
                        Next
                        Lst = Lst & "6"
                        Call MyFormsLoad(Lst)
                        BtMySave.Tag = "N"
                End Select
                ' Add item to ComMyLists, select it and tag it for recognition when applying changes
                IsLoad = True
                ComMyLists.Items.Add(New ListItem(0, Lst, ListName))
                ComMyLists.SelectedIndex = 0
                ' A non-empty Uid tells BtMyNew that a current list exists whose changes may need
                ' saving.
                ComMyLists.Uid = "1"
                ComMyLists.Tag = ListName
                BtMySave.Background = Brushes.LightSalmon
                MyOpen()
            Case Else
                ' Because each name is padded to the same width, sorting the combined strings
                ' orders them by name.
                List.Sort()
                For i = 0 To List.Count - 1
                    Nme = Trim(Mid(List(i), 1, 30))
                    ComMyLists.Items.Add(New ListItem(0, Mid(List(i), 31), Nme))
                    ' If the last used name is absent, Sel stays 0 and the first list is selected.
                    If Nme = ListName Then
                        Test = True
                        Sel = i
                    End If
                Next
                ' IsLoad is cleared before SelectedIndex is set, so the selection change is not
                ' filtered out by the IsLoad guard.
                IsLoad = False
                BtMySave.Background = Brushes.LightGray
                IsLoad = False
                ComMyLists.SelectedIndex = Sel
                ComMyLists.Uid = Sel
                ComMyLists.Tag = CType(ComMyLists.Items(Sel), ListItem).ListItemNme
        End Select

        IsLoad = False
        Return True
    End Function

    ''' <summary>
    ''' Rebuilds LstMy from the Calls table, checking each call whose character in list is "1", and
    ''' refills ComMySelect with its commands: 0 SELECT (ignored), -1 CLEAR, 1000 ALL, 999 TO and
    ''' one entry per enabled level.
    ''' </summary>
    Private Sub MyCallsLoad(ByVal list As String)


        Dim CallID As Integer
        Dim Grp As Integer
        Dim ChkBx As CheckBox
        Dim da As OleDbDataAdapter
        Dim ds As DataSet
        Dim Index, CGrp As Integer
        Dim Itm As ListBoxItem
        Dim Title, Sql As String
        Dim i As Integer
        Dim MaxGrp As Integer

        Title = ""
        ds = New DataSet
        On Error Resume Next
        IsLoad = True
        ComMySelect.Items.Clear()
        ComMySelect.Items.Add(New ListItem(0, "", "SELECT"))
        ComMySelect.Items.Add(New ListItem(-1, "", "CLEAR"))
        ComMySelect.Items.Add(New ListItem(1000, "", "ALL"))
        ComMySelect.Items.Add(New ListItem(999, "", "TO"))
        ' The last enabled level sets MaxGrp; e.g. MS and PLUS checked but not Advance gives 3, so
        ' the query keeps groups 1 and 2. With none checked MaxGrp is 0 and no rows come back.
        If ChkMS.IsChecked Then
            MaxGrp = 2
            ComMySelect.Items.Add(New ListItem(1, "", "MS"))
        End If
        If ChkPLUS.IsChecked Then
            MaxGrp = 3
            ComMySelect.Items.Add(New ListItem(2, "", "PLUS"))
        End If
        If AdvanceCallsCheckBox.IsChecked Then
            MaxGrp = 5
            ComMySelect.Items.Add(New ListItem(3, "", "A 1"))
            ComMySelect.Items.Add(New ListItem(4, "", "A 2"))
        End If
        ' Rows with Hex=2 or an Index of 0 or less are left out; ordering by Index keeps each
        ' group's rows together for the header logic below.
        Sql = "SELECT CallID, CGroup, Hex, Spk, Index FROM Calls WHERE CGroup < " & MaxGrp & " AND Index > 0 AND NOT Hex=2 ORDER BY Index ASC;"
        da = New OleDbDataAdapter(Sql, Connection)
        da.Fill(ds, "Calls")
        LstMy.Items.Clear()
        For i = 0 To ds.Tables("Calls").Rows.Count - 1
            Index = ds.Tables("Calls").Rows(i).Item(4)
            CGrp = ds.Tables("Calls").Rows(i).Item(1)
            If IsDBNull(ds.Tables("Calls").Rows(i).Item(4)) Then
            Else
                ' Grp starts at 0, so the first row always emits a header; each header is a
                ' disabled checkbox with Uid "0" and the group number in Tag.
                If CGrp <> Grp Then
                    Select Case CGrp
                        Case 1
                            Title = "M A I N S T R E A M - - - - - - - - - - - - - - - - -"
                        Case 2
                            Title = "P L U S - - -- - - - - - - - - - - - - - - - - - - -"
                        Case 3
                            Title = "A D V A N C E   1 - - - - - - - - - - - - - - - - - -"
                        Case 4
                            Title = "A D V A N C E   2 - - - - - - - - - - - - - - - - - -"
                    End Select
                    Itm = New ListBoxItem
                    ChkBx = New CheckBox
                    ChkBx.IsChecked = True
                    ChkBx.IsEnabled = False
                    ChkBx.Content = Title
                    ChkBx.Uid = "0"
                    ChkBx.Tag = CStr(CGrp)
                    Itm.Content = ChkBx
                    LstMy.Items.Add(Itm)
                    Grp = CGrp
                End If
                CallID = ds.Tables("Calls").Rows(i).Item(0)
                Itm = New ListBoxItem
                ChkBx = New CheckBox
                ' The call's CallID is its 1-based position in list; e.g. CallID 37 is checked
                ' when character 37 is "1".
                If Mid(list, CallID, 1) = "1" Then
                    ChkBx.IsChecked = True
                Else
                    ChkBx.IsChecked = False
                End If
                ChkBx.Content = ds.Tables("Calls").Rows(i).Item(3).ToString
                ' Uid carries the CallID that MyGetList and MyApplyList use as the string
                ' position; Tag carries the group MyMarkCalls filters on.
                ChkBx.Uid = CStr(CallID)
                ChkBx.Tag = CStr(CGrp)
                Itm.Content = ChkBx
                LstMy.Items.Add(Itm)
            End If
        Next
        ComMySelect.SelectedIndex = 0
        LstMy.ScrollIntoView(LstMy.Items(0))
        IsLoad = False
    End Sub

    ''' <summary>
    ''' Rebuilds LstMy from the Formations table, one query per group, with the same ComMySelect
    ''' commands as the call list but no level entries.
    ''' </summary>
    Private Sub MyFormsLoad(ByVal list As String)
        Dim ChkBx As CheckBox
        Dim da As OleDbDataAdapter
        Dim ds As DataSet
        Dim Grp, Index As Integer
        Dim Txt, Title, Text, Sql As String
        Dim i, k, gx As Integer
        Dim Itm As ListBoxItem


        Title = ""
        Text = ""
        Txt = ""
        On Error Resume Next
        IsLoad = True
        LstMy.Items.Clear()
        ComMySelect.Items.Clear()
        ComMySelect.Items.Add(New ListItem(0, "", "SELECT"))
        ComMySelect.Items.Add(New ListItem(-1, "", "CLEAR"))
        ComMySelect.Items.Add(New ListItem(1000, "", "ALL"))
        ComMySelect.Items.Add(New ListItem(999, "", "TO"))
        ' The loop maps gx to groups 1-12, then 16, 13, 14 and 18, which fixes the display order
        ' of the groups.
        For gx = 1 To 16
            Select Case gx
                Case 13
                    Grp = 16
                Case 14, 15
                    Grp = gx - 1
                Case 16
                    Grp = 18
                Case Else
                    Grp = gx
            End Select
            Sql = "SELECT FormID, Index, FGroup, Description, Name FROM Formations WHERE FGroup = " & Grp & " ORDER BY Index ASC;"
            ds = New DataSet
            da = New OleDbDataAdapter(Sql, Connection)
            da.Fill(ds, "Formations")
            ' The group number and its title come from the first row of the group's result.
            Grp = ds.Tables("Formations").Rows(0).Item(2)
            Title = ds.Tables("Formations").Rows(0).Item(3).ToString
            Itm = New ListBoxItem
            ChkBx = New CheckBox
            ChkBx.IsChecked = True
            ' Unlike call headers, formation headers stay enabled, so ticking one checks or
            ' unchecks its whole group through MyChecked.
            ChkBx.IsEnabled = True
            Txt = ""
            ' Spaces the title letter by letter, e.g. "Box" becomes "B o x ".
            For i = 1 To Len(Title)
                Txt = Txt & Mid(Title, i, 1) & Space(1)
            Next
            ChkBx.Content = Txt & "- - -- - - - - - - - - - - - - - - - - - - -"
            ChkBx.Uid = "0"
            ChkBx.Tag = CStr(Grp)
            Itm.Content = ChkBx
            LstMy.Items.Add(Itm)
            For k = 0 To ds.Tables("Formations").Rows.Count - 1
                Index = ds.Tables("Formations").Rows(k).Item(0)
                ' Each item shows the formation's Name followed by its group description.
                Text = ds.Tables("Formations").Rows(k).Item(4).ToString & Space(1) & Title
                Itm = New ListBoxItem
                ChkBx = New CheckBox
                ' FormID is the formation's position in list.
                If Mid(list, Index, 1) = "1" Then
                    ChkBx.IsChecked = True
                Else
                    ChkBx.IsChecked = False
                End If
                ChkBx.Content = Text
                ChkBx.Uid = CStr(Index)
                ChkBx.Tag = CStr(Grp)
                Itm.Content = ChkBx
                LstMy.Items.Add(Itm)
            Next
        Next
        ComMySelect.SelectedIndex = 0
        LstMy.ScrollIntoView(LstMy.Items(0))
        IsLoad = False
    End Sub

    ''' <summary>
    ''' Rebuilds a list string from LstMy: it starts as all spaces (600 for calls, 301 for
    ''' formations) and writes "1" or "0" at each item's Uid position, so positions with no item
    ''' stay spaces.
    ''' </summary>
    Private Function MyGetList(ByVal mode As Integer) As String
        Dim ChkBx As CheckBox
        Dim i, Index As Integer
        Dim TmpList As String = ""

        On Error Resume Next
        Select Case mode
            Case 1
                TmpList = Space(600)
            Case 2
                TmpList = Space(301)
        End Select
        ' Starting at 1 skips item 0, which both loaders always make a header; the other headers
        ' are skipped by their Uid of 0.
        For i = 1 To LstMy.Items.Count - 1
            ChkBx = CType(CType(LstMy.Items(i), ListBoxItem).Content, CheckBox)
            Index = CInt(ChkBx.Uid)
            If Index > 0 Then
                Select Case ChkBx.IsChecked
                    Case True
                        Mid(TmpList, Index, 1) = "1"
                    Case False
                        Mid(TmpList, Index, 1) = "0"
                End Select
            End If
        Next
        If mode = 2 And OptMyForms.IsChecked Then
            ' Position 301 of a formation list holds the arrangement ID (6, 4 or 2) selected in
            ' ComMyArrs.
            Mid(TmpList, 301, 1) = CType(ComMyArrs.Items(ComMyArrs.SelectedIndex), ListItem).ListItemID
        End If
        Return TmpList
    End Function

    Private Sub ComMySelect_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles ComMySelect.SelectionChanged
        On Error Resume Next
        ' Index 0 is the "SELECT" prompt, so choosing it does nothing; every other entry passes
        ' its ListItemID to MyMarkCalls.
        If IsLoad Or ComMySelect.SelectedIndex < 1 Then Exit Sub
        MyMarkCalls(CType(ComMySelect.Items(ComMySelect.SelectedIndex), ListItem).ListItemID)
    End Sub

    Private Sub ComMyArrs_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles ComMyArrs.SelectionChanged
        On Error Resume Next
        If IsLoad Then Exit Sub
        BtMySave.Background = Brushes.LightSalmon
    End Sub

    ''' <summary>
    ''' Handles ticks in LstMy. A header (Uid "0") applies its state to its whole group by calling
    ''' MyMarkCalls with group+200 to check or group+100 to uncheck; e.g. ticking the group 2 header
    ''' sends 202.
    ''' </summary>
    Private Sub MyChecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim chkBx As CheckBox
        Dim No As Integer

        On Error Resume Next
        If IsLoad Then Exit Sub
        BtMySave.Background = Brushes.LightSalmon
        chkBx = CType(e.OriginalSource, CheckBox)
        No = chkBx.Tag
        If chkBx.Uid = "0" Then
            If chkBx.IsChecked Then
                MyMarkCalls(No + 200)
            Else
                MyMarkCalls(No + 100)
            End If
            Exit Sub
        End If
        ' The Uid of the last ticked item becomes the anchor that the "TO" command marks up to.
        StckMyCalls.Tag = chkBx.Uid
        ' ComMySelect is reset to "SELECT" under IsLoad so that its handler does not rerun a
        ' command.
        IsLoad = True
        ComMySelect.SelectedIndex = 0
        IsLoad = False
    End Sub

    ''' <summary>
    ''' Applies a command to every checkbox in LstMy, headers included. Modes 101-199 uncheck group
    ''' mode-100 and 201-299 check group mode-200; any other mode checks items whose group is at
    ''' most mode and whose position is at most Call1, and unchecks the rest.
    ''' </summary>
    Private Sub MyMarkCalls(ByVal mode As Integer)
        Dim i, HL As Integer
        Dim ChkBx As CheckBox
        ' Call1 stays 1000 unless mode is 999, so by default no position limit applies: ALL (1000)
        ' checks everything, CLEAR (-1) unchecks everything, and level n checks groups 1 to n
        ' only.
        Dim Call1 As Integer = 1000
        Dim ToUid As String = ""

        ChkBx = New CheckBox
        On Error Resume Next
        IsLoad = True
        ' For "TO", Call1 becomes the position of the anchor item; e.g. the anchor at position 50
        ' leaves items 0 to 50 checked and all later ones unchecked. If the anchor is not found,
        ' everything is checked.
        If mode = 999 Then
            ToUid = StckMyCalls.Tag.ToString
            For i = 1 To LstMy.Items.Count - 1
                ChkBx = CType(CType(LstMy.Items(i), ListBoxItem).Content, CheckBox)
                If ChkBx.Uid = ToUid Then
                    Call1 = i
                    Exit For
                End If
            Next
        End If
        For i = 0 To LstMy.Items.Count - 1
            ChkBx = CType(CType(LstMy.Items(i), ListBoxItem).Content, CheckBox)
            HL = CInt(ChkBx.Tag.ToString)
            If mode > 100 And mode < 300 Then
                If mode < 200 Then
                    If HL = mode - 100 Then
                        ChkBx.IsChecked = False
                    End If
                Else
                    If HL = mode - 200 Then
                        ChkBx.IsChecked = True
                    End If
                End If
            Else
                If HL > 0 Then
                    If HL <= mode And i <= Call1 Then
                        ChkBx.IsChecked = True
                    Else
                        ChkBx.IsChecked = False
                    End If
                End If
            End If
        Next

        IsLoad = False
        BtMySave.Background = Brushes.LightSalmon
    End Sub

    ''' <summary>
    ''' Returns True only when the list has the wrong length for its mode and the user chooses to
    ''' discard it (MsgCode 4); a correct length returns False with no prompt.
    ''' </summary>
    Private Function MyCrossCheckFailed(ByVal list As String, ByVal mode As Integer) As Boolean
        Select Case mode
            Case 1
                If Len(list) = 600 Then Return False
            Case 2
                If Len(list) = 301 Then Return False
        End Select

        Msg = "Error loading or saving list." & vbCrLf & vbCrLf & "Discard this list?"
        CallMessage(3, 22, 3, "My List", "")
        If MsgCode = 4 Then Return True

        Return False
    End Function

    ''' <summary>
    ''' Makes the on-screen list the active one: calls write InMyCalls for each CallID shown, and
    ''' formations store the rebuilt string in MyFormsList. It reads the current checkboxes, so
    ''' unsaved edits take effect too.
    ''' </summary>
    Private Sub MyApplyList(ByVal mode As Integer)
        On Error Resume Next
        If ComMyLists.Items.Count = 0 Or ComMyLists.SelectedIndex = -1 Then Exit Sub
        IsLoad = True
        Select Case mode
            Case 1
                Dim i, k As Integer
                Dim ChkBx As CheckBox
                For i = 1 To LstMy.Items.Count - 1
                    ChkBx = CType(CType(LstMy.Items(i), ListBoxItem).Content, CheckBox)
                    k = CInt(ChkBx.Uid)
                    If k > 0 Then
                        If ChkBx.IsChecked Then
                            ' Only CallIDs present in the list are written. Other CallArray
                            ' entries keep their InMyCalls value.
                            CallArray(k).InMyCalls = True
                        Else
                            CallArray(k).InMyCalls = False
                        End If
                    End If
                Next
                MyCalls = CType(ComMyLists.Items(ComMyLists.SelectedIndex), ListItem).ListItemNme
                ChkMyCalls.IsChecked = True
                ChkMyCalls.Background = Brushes.Plum
            Case 2
                MyFormsList = MyGetList(2)
                MyForms = CType(ComMyLists.Items(ComMyLists.SelectedIndex), ListItem).ListItemNme
                ChkMyForms.IsChecked = True
                ChkMyForms.Background = Brushes.Plum
        End Select
        IsLoad = False
        LastListCalls = ""
        ListCalls(0)
    End Sub

    ''' <summary>
    ''' Returns 0 when nothing was saved (no name, a declined new list, or a failed check), 1 when
    ''' the caller should abort, and 2 when the list was saved or the user kept the existing file.
    ''' </summary>
    Private Function MySaveList(ByVal mode As Integer) As Integer
        Dim FileExt, listname As String
        FileExt = ""
        Dim ListType As String = ""
        listname = ""
        Dim TestList As String
        On Error Resume Next
        listname = ComMyLists.Tag.ToString
        If listname = "" Then
            VBeep(5)
            Return 0
        End If
        ' Tag "N" marks a list that has never been written, which changes the prompt wording.
        If BtMySave.Tag.ToString = "N" Then
            Msg = "Save '" & listname & "' as new list?"
        Else
            Msg = "Save changes to '" & listname & "'?"
        End If

        CallMessage(2, 13, 4, "Save My List", "")
        Select Case MsgCode
            Case 1
                Return 1
            ' For a stored list, declining returns 2 so the caller still applies the on-screen
            ' list; for a new list a second prompt decides between aborting (1) and discarding
            ' (0).
            Case 3
                If BtMySave.Tag.ToString = "N" Then
                    Msg = "The current list is a new one. It will be lost if not saved." & vbCrLf & vbCrLf & "Continue?"
                    CallMessage(2, 12, 3, "Save List", "")
                    If MsgCode = 3 Then Return 1
                    Return 0
                Else
                    Return 2
                End If
            Case Else
                ' The "N" mark is cleared before writing, so the next save prompt speaks of saving
                ' changes.
                BtMySave.Tag = ""
                TestList = MyGetList(CurrentMode)
                If MyCrossCheckFailed(TestList, mode) Then
                    BtMySave.Background = Brushes.LightGray
                    Return 0
                End If
                Select Case CurrentMode
                    Case 1
                        FileExt = "ccl"
                        ListType = "Call List"
                    Case 2
                        FileExt = "cfl"
                        ListType = "Formation List"
                End Select
                SaveFile(FileExt, ListType, listname, TestList, True)
                ' Keeps the list string held by the ComMyLists item equal to what was just
                ' written.
                CType(ComMyLists.Items(ComMyLists.SelectedIndex), ListItem).ListItemTag = TestList
                BtMySave.Background = Brushes.LightGray
                Return 2
        End Select

    End Function

    Private Sub BtMySave_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles BtMySave.Click
        On Error Resume Next

        MySaveList(CurrentMode)
    End Sub

    ''' <summary>
    ''' Adds a new unsaved list with every flag set, after offering to save pending changes to the
    ''' current list; cancelling that prompt cancels the new list.
    ''' </summary>
    Private Sub BtMyNew_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles BtMyNew.Click
        Dim List, NewList As String
        Dim k As Integer

        Dim ListType As String = ""
        List = ""
        NewList = ""
        On Error Resume Next
        If BtMySave.Background Is Brushes.LightSalmon And ComMyLists.Uid <> "" Then
            If MySaveList(CurrentMode) = 1 Then Exit Sub
        End If
        Select Case CurrentMode
            Case 1
                ListType = "Call List"
                For k = 1 To 600
                    List = List & "1"
                Next
            Case 2
                ListType = "Formation List"
                For k = 1 To 300
                    List = List & "1"
                Next
                List = List & "6"
        End Select

        Do
            Msg = "Please enter a name for your new " & ListType
            Messenger.TxtMInput.MaxLength = 30
            ' The typed name comes back in Msg; MsgCode 1 cancels, and names shorter than 3
            ' characters are refused and asked for again.
            CallMessage(1, 35, 6, "My List", "")
            If MsgCode = 1 Then Exit Sub
            If Len(Trim(Msg)) < 3 Then
                Msg = "Must have min.3 characters."
                CallMessage(2, 3, 2, "My List", "")
                If MsgCode = 1 Then Exit Sub
            Else
                Exit Do
            End If
        Loop
        NewList = Trim(Msg)
        ' -1 excludes no list from the duplicate check, whereas renaming passes the renamed list's
        ' own index.
        If MyNameExists(NewList, -1) Then Exit Sub

        ' Append selection as new item, select it and tag it for recognition when applying changes
        IsLoad = True
        ' Resets the arrangement to "ALL ARR", matching the "6" at position 301 of the new
        ' formation list.
        ComMyArrs.SelectedIndex = 0
        ComMyLists.Items.Add(New ListItem(0, List, NewList))
        IsLoad = False
        If OptMyCalls.IsChecked Then
            MyCalls = NewList
        Else
            MyForms = NewList
        End If
        ComMyLists.SelectedIndex = ComMyLists.Items.Count - 1
        BtMySave.Background = Brushes.LightSalmon
        BtMySave.Tag = "N"

    End Sub

    ''' <summary>
    ''' Renames the selected list in ComMyLists only and marks it changed, so the next save writes
    ''' it under the new name read from ComMyLists.Tag.
    ''' </summary>
    Private Sub BtMyRename_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles BtMyRename.Click
        Dim listname As String = ""
        Dim fIndex As Integer
        fIndex = ComMyLists.SelectedIndex
        On Error Resume Next
        If fIndex < 0 Then Exit Sub
        listname = CType(ComMyLists.Items(fIndex), ListItem).ListItemNme

        Do
            Msg = "Please enter a new name for" & vbCrLf & vbCrLf & listname
            Messenger.TxtMInput.MaxLength = 30
            CallMessage(1, 34, 6, "My List", "")
            If Len(Trim(Msg)) < 3 Then
                Msg = "Must have min.3 characters."
                CallMessage(1, 3, 2, "My List", "")
                If MsgCode = 1 Then Exit Sub
            Else
                Exit Do
            End If
        Loop
        listname = Trim(Msg)
        If MyNameExists(listname, fIndex) Then Exit Sub

        IsLoad = True
        CType(ComMyLists.Items(fIndex), ListItem).ListItemNme = listname
        ' Deselecting and reselecting under IsLoad makes the combo box show the changed name
        ' without running the selection handlers.
        ComMyLists.SelectedIndex = -1
        ComMyLists.SelectedIndex = fIndex
        IsLoad = False
        ComMyLists.Uid = fIndex
        ComMyLists.Tag = listname
        BtMySave.Background = Brushes.LightSalmon
    End Sub
#End Region

End Class
