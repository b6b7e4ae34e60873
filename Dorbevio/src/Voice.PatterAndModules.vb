' Lets the user edit two kinds of records kept in the Patter table: patter phrases, with IDs from
' 1 to 1499, and modules, with IDs above 1500. New or renamed phrases are checked against both
' record kinds and against the command names returned by CmdQuery. ListPatter fills LstPatter.
' Selecting an entry first runs SavePatter on the previously selected item (IndxP). SavePatter
' validates the text, writes it through an OleDbCommandBuilder and relists. For modules,
' LstModules_SelectionChanged decodes a stored code string into five LbCall slots, and ApplyModCmd
' fills the slot chosen by SetModOpt from the combos built by ListModCommands. IsBlocked is shared
' by all list rebuilds to keep the selection handlers quiet, and Option Compare Text makes every =
' string comparison here case-insensitive.
Option Compare Text

Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Partial Public Class MainWindow2
    Inherits Window

    ''' <summary>
    ''' While True, the selection-changed handlers return at once, so rebuilding or refilling a list
    ''' does not trigger saves or reloads.
    ''' </summary>
    Private IsBlocked As Boolean
    ''' <summary>
    ''' Set after a patter phrase is saved successfully.
    ''' </summary>
    Private VoiceChanged As Boolean
    ''' <summary>
    ''' SQL text filled by SetCmdQuery and run to load command rows for the duplicate and alias
    ''' checks.
    ''' </summary>
    Private CmdQuery As String
    ''' <summary>
    ''' Holds the value returned by the last SavePatter call made from LstPatter_SelectionChanged.
    ''' </summary>
    Private Result As Integer

    Private IndxM As Integer
    ''' <summary>
    ''' Index in LstPatter of the item being edited; SavePatter reads the old name and ID from this
    ''' position.
    ''' </summary>
    Private IndxP As Integer
    ''' <summary>
    ''' Module slot (1 to 5) that receives combo picks; 0 means no slot is chosen and picks are
    ''' ignored.
    ''' </summary>
    Private ModInd As Integer
    Private IsNewMod As Boolean

    ''' <summary>
    ''' Returns 1 when every word of a phrase with two or more words is matched by a command name,
    ''' either alone or as a run of consecutive words shorter than the whole phrase; otherwise
    ''' returns 0, including for single words. Each comparison is against columns 2 to 8 of every
    ''' command row, after ToLower and Trim.
    ''' </summary>
    Private Function AliasTest(ATxt As String) As Integer
        ' test whether aliased phrase has components that do not sound enough alike
        On Error Resume Next
        Dim S As String = ATxt

        Dim TstPhr As String 'trial phrase (one or more words)
        Dim Cmds As OleDbDataAdapter
        Dim Commands As DataSet
        Dim Hits As Integer

        Dim m As Integer
        Dim c As Integer
        Dim k As Integer
        Dim i As Integer
        Dim j As Integer
        Dim n As Integer
        Dim Words() As String = S.Split(" "c)
        Dim Size As Integer = Words.Count
        ' Check(i) becomes True once word i is covered by some command name; Split always returns
        ' at least one element, so the array is never empty.
        Dim Check(Size - 1) As Boolean
        If Size < 2 Then Return 0

        Commands = New DataSet
        ' SetCmdQuery(0) fills CmdQuery, which the adapter then runs.
        SetCmdQuery(0)
        Cmds = New OleDbDataAdapter(CmdQuery, Connection)
        Cmds.Fill(Commands, "Calls")

        For i = 0 To Words.Count - 1 ' etablish presence of words in command list
            For j = 0 To Commands.Tables("Calls").Rows.Count - 1
                For k = 2 To 8
                    If Commands.Tables("Calls").Rows(j)(k).ToString.ToLower = Trim(Words(i).ToLower) Then
                        Check(i) = True
                    End If
                Next
            Next
        Next

        ' m is the run length; it stops at Size - 1, so the whole phrase is never compared as a
        ' single command.
        For m = 2 To Size - 1 ' etablish presence of non generic phrases in command list
            For n = 0 To Size - m
                TstPhr = ""
                ' concatenate phrase to test
                For j = 0 To m - 1
                    ' Each word gets a trailing space, and the Trim in the comparison drops the
                    ' last one, so a run compares as single-spaced text.
                    TstPhr = TstPhr & Trim(Words(n + j).ToLower) & " "
                Next

                For i = 0 To Commands.Tables("Calls").Rows.Count - 1
                    For k = 2 To 8
                        If Commands.Tables("Calls").Rows(i)(k).ToString.ToLower = Trim(TstPhr) Then
                            For j = n To n + m - 1
                                Check(j) = True
                            Next
                        End If
                    Next
                Next
            Next
        Next

        For j = 0 To Size - 1
            If Check(j) Then
                Hits = Hits + 1
            End If
        Next

        ' Example: for "a b c", if "a" matches one command and "b c" matches another, all three
        ' Check entries become True, Hits = 3 = Size, and the alias is rejected.
        If Hits = Size Then
            Msg = "'" & ATxt & "' can be misinterpeted as a string of distinct commands and should not be used."
            Main.CallMessage(1, 2, 2, "Voice Check Alias", "")
            Return 1
        End If

        Return 0

    End Function

    ''' <summary>
    ''' Rebuilds LstPatter from the phrase records (IDs 1 to 1499), optionally sorted A-Z, and then
    ''' reselects the entry whose name equals the text in TxtMod.
    ''' </summary>
    Private Sub ListPatter()

        Dim Gen As OleDbDataAdapter
        Dim Generic As DataSet
        Dim i As Integer
        Dim SQLstring As String
        Dim RecCnt As Integer = 0
        Dim Patters As New List(Of ListItem)
        Dim L As String

        Generic = New DataSet
        On Error Resume Next

        SQLstring = "SELECT * FROM Patter WHERE ID > 0 AND ID < 1500 ORDER BY ID;"
        Gen = New OleDbDataAdapter(SQLstring, Connection)
        Gen.MissingSchemaAction = MissingSchemaAction.AddWithKey
        Gen.Fill(Generic, "Patter")

        ' Keeps LstPatter_SelectionChanged from calling SavePatter while the list is cleared and
        ' refilled.
        IsBlocked = True
        LstPatter.Items.Clear()

        For i = 0 To Generic.Tables("Patter").Rows.Count - 1
            L = Generic.Tables("Patter").Rows(i)(1).ToString
            ' The item keeps the phrase's ID, which SavePatter and DeletePatter look up.
            Patters.Add(New ListItem(CInt(Generic.Tables("Patter").Rows(i)(0)), "True", L))
        Next

        ' The A-Z order relies on the default comparer of ListItem.
        If ChkAZ.IsChecked Then Patters.Sort()

        For i = 0 To Patters.Count - 1
            ' RecCnt is the list index, taken after the optional A-Z sort.
            If Patters(i).ListItemNme = Trim(TxtMod.Text) Then RecCnt = i ' set record index for Patter just added
            LstPatter.Items.Add(Patters(i))
        Next

        ' IsBlocked is cleared before the selection is set, so setting SelectedIndex raises
        ' LstPatter_SelectionChanged, which loads TxtMod, BtTestMod.Tag and IndxP from the chosen
        ' item.
        IsBlocked = False
        ' Check module text image. If module is found do not insert text at top of list
        Select Case RecCnt
            Case 0 ' not found, nothing to do
                LstPatter.SelectedIndex = -1
                TxtMod.Text = ""
            Case Else ' found, select module
                LstPatter.SelectedIndex = RecCnt
        End Select
        SaveFlag(False)

    End Sub

    ''' <summary>
    ''' Before it moves to the new entry, the handler offers to save edits to the previous one.
    ''' IndxP still points at the previous entry because it is only updated further down.
    ''' </summary>
    Private Sub LstPatter_SelectionChanged(sender As Object, e As EventArgs) Handles LstPatter.SelectionChanged
        On Error Resume Next
        If IsBlocked Then Exit Sub
        Result = SavePatter(False, True)
        ' A result above 0 means the user chose to stay or validation failed, so the new entry is
        ' not loaded and the edited text stays in TxtMod.
        If Result > 0 Then Exit Sub

        IsBlocked = True
        ' DeletePatter reads the record ID from this tag.
        BtTestMod.Tag = CStr(CType(LstPatter.SelectedItem, ListItem).ListItemID)
        TxtMod.Text = CType(LstPatter.SelectedItem, ListItem).ListItemNme

        IndxP = LstPatter.SelectedIndex
        SaveFlag(False)
        IsBlocked = False

    End Sub

    ''' <summary>
    ''' Returns 1 when the caller should stay on the edited item (the user chose to stay, or
    ''' validation failed) and 0 otherwise, whether or not anything was written. Without a
    ''' selection, or when IsNew is set, it inserts a row; otherwise it renames the record at IndxP.
    ''' Confirm asks the user first.
    ''' </summary>
    Private Function SavePatter(IsNew As Boolean, Confirm As Boolean) As Integer
        Dim OldName As String = ""
        Dim NName As String = ""
        Dim Gen As OleDbDataAdapter
        Dim ModDA As OleDbDataAdapter
        Dim Calls As OleDbDataAdapter
        Dim Generic As DataSet
        Dim ModDS As DataSet
        Dim CallsDS As DataSet
        Dim ID As Integer
        Dim ElemID As Integer
        Dim RowIndx As Integer
        Dim NewID As Integer
        Dim Col As Integer
        Dim Test As String
        Dim dbta As OleDbCommandBuilder
        Dim dbts As OleDbCommandBuilder
        Dim row As DataRow

        Generic = New DataSet
        ModDS = New DataSet
        CallsDS = New DataSet

        ' Exit Function returns the Integer default, 0.
        If PtrChanged = False Then Exit Function 'nothing to do
        If LstPatter.SelectedIndex > -1 Then
            OldName = CType(LstPatter.Items(IndxP), ListItem).ListItemNme
            ElemID = CType(LstPatter.Items(IndxP), ListItem).ListItemID
        Else
            ' With no selection there is no old record, so the text is always added as a new
            ' phrase.
            IsNew = True
        End If
        NName = Trim(TxtMod.Text)

        If IsNew Then
            Msg = "Add '" & NName & "' as new?"
        Else
            ' A change only in letter case counts as unchanged and is not saved.
            If NName.ToLower = OldName.ToLower Then Return 0
            Msg = "Save '" & NName & "'?"
        End If
        If Confirm Then
            Select Case IsNew
                Case False
                    Main.CallMessage(2, 13, 4, "Voice Save Patter", "")
                Case True
                    Main.CallMessage(2, 12, 4, "Voice Save Patter", "")
            End Select
            ' MsgCode 3 returns 0 without saving, so the caller goes on; MsgCode 1 returns 1, so
            ' the caller stays on the edited item.
            If MsgCode = 3 Then Return 0
            If MsgCode = 1 Then Return 1
        End If

        ' Test patter is longer than 2 characters
        If Len(NName) < 3 Then
            Msg = "A phrase must have at least 3 characters."
            Main.CallMessage(1, 2, 2, "Voice Save Patter", "")
            Return 1
        End If

        ' isolate name if Name exist, check duplicates in Patter
        Test = "SELECT * FROM Patter WHERE ID > 0 AND ID < 1500 ORDER BY ID;"
        Gen = New OleDbDataAdapter(Test, Connection)
        ' AddWithKey loads the primary key, which the OleDbCommandBuilder below needs to generate
        ' its UPDATE and INSERT commands.
        Gen.MissingSchemaAction = MissingSchemaAction.AddWithKey
        Gen.Fill(Generic, "Patter")

        For ID = 0 To Generic.Tables("Patter").Rows.Count - 1
            ' RowIndx records which DataTable row holds the edited record. The rename writes to
            ' that row, and a name match on that row is not reported as a duplicate.
            If CInt(Generic.Tables("Patter").Rows(ID)(0)) = ElemID Then RowIndx = ID
            If Generic.Tables("Patter").Rows(ID)(1).ToString.ToLower = NName.ToLower Then
                If IsNew Or ID <> RowIndx Then
                    Msg = "This phrase already exists as patter."
                    Main.CallMessage(1, 2, 2, "Voice Save Patter", "")
                    Return 1
                End If
            End If
        Next

        ' test if phrase is in module list
        Test = "SELECT * FROM Patter WHERE ID > 1500 ORDER BY ID;"
        ' Module records share the Patter table with IDs above 1500, as listed by ListModules.
        ModDA = New OleDbDataAdapter(Test, Connection)
        ModDA.MissingSchemaAction = MissingSchemaAction.AddWithKey
        ModDA.Fill(ModDS, "Patter")

        For ID = 0 To ModDS.Tables("Patter").Rows.Count - 1
            If ModDS.Tables("Patter").Rows(ID)(1).ToString.ToLower = NName.ToLower Then
                Msg = "This phrase already exists as a module."
                Main.CallMessage(1, 2, 2, "Voice Save Patter", "")
                Return 1
            End If
        Next

        ' test if phrase exists in commands
        SetCmdQuery(0)
        Calls = New OleDbDataAdapter(CmdQuery, Connection)
        Calls.Fill(CallsDS, "Calls")

        For ID = 0 To CallsDS.Tables("Calls").Rows.Count - 1
            For Col = 2 To 8 ' search Calls tables from Call to Init
                If CallsDS.Tables("Calls").Rows(ID)(Col).ToString.ToLower = NName.ToLower Then
                    Msg = "This phrase already exists as a command."
                    Main.CallMessage(1, 2, 2, "Voice Save Patter", "")
                    Return 1
                End If
            Next
        Next

        SaveFlag(False)

        Try
            Select Case IsNew
                Case False
                    'update record
                    Generic.Tables("Patter").Rows(RowIndx)(1) = NName
                    ' this will update the database to match the dataset
                    dbta = New OleDbCommandBuilder(Gen)
                    Gen.Update(Generic, "Patter")
                Case True
                    If Generic.Tables("Patter").Rows.Count > 0 Then
                        ' Rows are ordered by ID, so the last row holds the highest phrase ID and
                        ' the new record gets that ID plus one. Example: a last ID of 57 gives 58,
                        ' and an empty table gives 1. A last ID of 199 is refused below, so no new
                        ' phrase gets an ID above 199.
                        NewID = CInt(Generic.Tables("Patter").Rows(Generic.Tables("Patter").Rows.Count - 1)(0))
                    Else
                        NewID = 0
                    End If
                    If NewID > 198 Then
                        Msg = "Could not save patter."
                        Main.CallMessage(1, 2, 2, "Voice Save Patter", "")
                        Return 0
                    End If
                    ' this will update the database to match the dataset
                    dbts = New OleDbCommandBuilder(Gen)
                    row = Generic.Tables("Patter").NewRow()
                    row("ID") = NewID + 1
                    row("Name") = NName
                    Generic.Tables("Patter").Rows.Add(row)
                    Gen.Update(Generic, "Patter")
            End Select
        Catch ex As Exception
            Msg = "Could not save patter."
            Main.CallMessage(1, 2, 2, "Voice Save Patter", "")
            Return 0
        End Try

        ' Relisting reselects the saved phrase because TxtMod still holds its text.
        ListPatter()
        VoiceChanged = True
        BtUpdate.IsEnabled = True

        Return 0

    End Function

    ''' <summary>
    ''' Deletes the record whose ID is held in BtTestMod.Tag after the user confirms, then relists
    ''' the phrases.
    ''' </summary>
    Private Sub DeletePatter()
        Dim ID As Integer
        Dim newAdapter As OleDbDataAdapter
        Dim newDataSet As DataSet = New DataSet
        Dim S As String

        ID = CInt(BtTestMod.Tag.ToString)
        S = "SELECT * FROM Patter WHERE ID=" & CStr(ID) & ";"
        newAdapter = New OleDbDataAdapter(S, Connection)
        newAdapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
        newAdapter.Fill(newDataSet, "Patter")

        ' Goes ahead only when exactly one row has that ID.
        If newDataSet.Tables("Patter").Rows.Count = 1 Then
            Msg = "Delete '" & newDataSet.Tables("Patter").Rows(0)(1).ToString & "' ?"
            Main.CallMessage(2, 12, 3, "Voice Delete Patter", "")
            If MsgCode = 3 Then Exit Sub
            Try
                ' The builder derives the DELETE command from the select and the key loaded by
                ' AddWithKey. Delete only marks the row, and Update sends the command.
                Dim dataCmd As OleDbCommandBuilder = New OleDbCommandBuilder(newAdapter)
                newDataSet.Tables("Patter").Rows(0).Delete()
                newAdapter.Update(newDataSet, "Patter")
            Catch ex As Exception
                Msg = "Could not delete patter"
                Main.CallMessage(1, 2, 2, "Voice Delete Patter", "")
            End Try

            ' The list is rebuilt whether or not the delete succeeded.
            ListPatter()


        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the phrase list after the A-Z option changes and keeps the same entry selected,
    ''' matching it by name.
    ''' </summary>
    Private Sub AZChanged()
        Dim SelName As String
        Dim i As Integer

        If IsBlocked Then Exit Sub
        If VoiceModule.ModEdit < 2 Then Exit Sub ' confirming Modules for screen startup

        SelName = ""
        On Error Resume Next
        ' The name is captured first because ListPatter clears the list.
        If LstPatter.SelectedIndex > -1 Then SelName = CType(LstPatter.SelectedItem, ListItem).ListItemNme

        ListPatter() ' this will set last modules selected

        If SelName = "" Then Exit Sub

        For i = 0 To LstPatter.Items.Count - 1
            ' Uses a case-insensitive comparison; the first matching entry is selected.
            If CType(LstPatter.Items(i), ListItem).ListItemNme = SelName Then
                LstPatter.SelectedIndex = i
                Exit For
            End If
        Next

    End Sub

    ''' <summary>
    ''' Resets the module editor: text, the five call slots, the combos, the slot choice and the
    ''' new-module flag.
    ''' </summary>
    Private Sub ClearModFields()
        On Error Resume Next
        TxtMod.Text = ""
        TxtMod.Background = Brushes.White
        BtTestMod.Tag = ""
        LbCall1.Text = ""
        LbCall2.Text = ""
        LbCall3.Text = ""
        LbCall4.Text = ""
        LbCall5.Text = ""
        LbCall1.Tag = ""
        LbCall2.Tag = ""
        LbCall3.Tag = ""
        LbCall4.Tag = ""
        LbCall5.Tag = ""
        ' Checking OptMod1 unchecks the other radio buttons in its group, and then unchecking it
        ' leaves none checked.
        OptMod1.IsChecked = True
        OptMod1.IsChecked = False
        ComModActs.SelectedIndex = -1
        ComModCalls.SelectedIndex = -1
        ' With ModInd at 0, ApplyModCmd ignores combo picks until a slot button is chosen.
        ModInd = 0
        IsNewMod = False
        SaveFlag(False)
    End Sub

    ''' <summary>
    ''' Rebuilds LstModules from records with IDs above 1500. Each ListItem keeps the full stored
    ''' text as its tag and shows the text from index 21 on.
    ''' </summary>
    Private Sub ListModules()

        Dim Gen As OleDbDataAdapter
        Dim Generic As DataSet
        Dim i As Integer
        Dim L As String
        Dim SQLstring As String
        Dim Code As Integer
        Dim TxtMdl As String
        Dim RecCnt As Integer = 0
        Dim Modules As New List(Of ListItem)

        Generic = New DataSet

        On Error Resume Next

        ' IsBlocked is set before the query, so LstModules_SelectionChanged stays inactive while
        ' the list is cleared.
        IsBlocked = True

        SQLstring = "SELECT * FROM Patter WHERE ID > 1500 ORDER BY ID;"
        Gen = New OleDbDataAdapter(SQLstring, Connection)
        Gen.MissingSchemaAction = MissingSchemaAction.AddWithKey
        Gen.Fill(Generic, "Patter")

        LstModules.Items.Clear()

        For i = 0 To Generic.Tables("Patter").Rows.Count - 1 ' file ROWS from Generic
            L = Generic.Tables("Patter").Rows(i)(1).ToString
            Code = CInt(Generic.Tables("Patter").Rows(i)(0).ToString)
            ' The skipped characters include the first 20, which hold the five 4-digit command
            ' codes that LstModules_SelectionChanged reads back from the tag.
            TxtMdl = L.Substring(21)
            Modules.Add(New ListItem(Code, L, TxtMdl))
        Next

        If ChkAZ.IsChecked Then Modules.Sort()

        For i = 0 To Modules.Count - 1
            ' Finds the entry to reselect the same way ListPatter does.
            If Modules(i).ListItemNme = Trim(TxtMod.Text) Then RecCnt = i
            LstModules.Items.Add(Modules(i))
        Next

        IsBlocked = False
        ' Check module text image. If module is found do not insert text at top of list

        Select Case RecCnt
            Case 0 ' not found, nothing to do
                LstModules.SelectedIndex = -1
                TxtMod.Text = ""
            Case Else ' found, select module
                LstModules.SelectedIndex = RecCnt
        End Select
        SaveFlag(False)

    End Sub

    ''' <summary>
    ''' Fills ComModCalls with fixed turn entries plus commands from groups enabled in CallGroups.
    ''' It fills ComModActs with all named commands of group 12.
    ''' </summary>
    Private Sub ListModCommands()

        Dim Cmd As OleDbDataAdapter
        Dim Commands As DataSet
        Dim CmdGroup As Integer = 0
        Dim CmdCode As Integer = 0
        Dim CmdName As String = ""
        Dim i As Integer
        Dim s2 As String

        Commands = New DataSet
        On Error Resume Next

        ComModCalls.Items.Clear()
        ' The blank first entry lets a slot be cleared: ApplyModCmd turns a blank name into code
        ' 0.
        ComModCalls.Items.Add(New ListItem(0, "", Space(80)))
        ComModCalls.Items.Add(New ListItem(1001, "", "U-Turn Back"))
        ComModCalls.Items.Add(New ListItem(1002, "", "Face Your Partner"))
        ComModCalls.Items.Add(New ListItem(1003, "", "Face Right"))
        ComModCalls.Items.Add(New ListItem(1004, "", "Face Left"))
        ComModCalls.Items.Add(New ListItem(1005, "", "Face In"))
        ComModCalls.Items.Add(New ListItem(1006, "", "Face Out"))
        ComModCalls.Items.Add(New ListItem(1007, "", "And Roll"))

        ComModActs.Items.Clear()
        ComModActs.Items.Add(New ListItem(0, "", Space(80)))

        'Filter by sublists in Call list
        SetCmdQuery(0)
        Cmd = New OleDbDataAdapter(CmdQuery, Connection)
        Cmd.Fill(Commands, "Calls")
        ' Position CmdGroup of s2 (1-based) holds "1" when that group is offered. The appended
        ' "001000" covers groups past the end of CallGroups: with CallGroups of length 5, group 8
        ' reads the third appended character, "1".
        s2 = CallGroups & "001000"
        For i = 0 To Commands.Tables("Calls").Rows.Count - 1
            CmdCode = CInt(Commands.Tables("Calls").Rows(i).Item(0)) ' Code value
            CmdGroup = CInt(Commands.Tables("Calls").Rows(i).Item(1)) ' Group ID
            Select Case CmdGroup
                ' Group 12 rows go to the actions combo whatever CallGroups holds.
                Case 12
                    If IsDBNull(Commands.Tables("Calls").Rows(i).Item(2).ToString) Or Commands.Tables("Calls").Rows(i).Item(2).ToString = "" Then Continue For
                    CmdName = Commands.Tables("Calls").Rows(i).Item(2).ToString
                    ComModActs.Items.Add(New ListItem(CmdCode, "", CmdName))
                    Continue For
                Case Else
                    If s2.Substring(CmdGroup - 1, 1) = "1" Then ' filters TWO (2) to CSL
                        ' Code 111 is left out of the calls combo.
                        If CmdCode = 111 Then Continue For
                        If IsDBNull(Commands.Tables("Calls").Rows(i).Item(2).ToString) Or Commands.Tables("Calls").Rows(i).Item(2).ToString = "" Then Continue For
                        CmdName = Commands.Tables("Calls").Rows(i).Item(2).ToString
                        ComModCalls.Items.Add(New ListItem(CmdCode, "", CmdName))
                        Continue For
                    End If
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Takes the slot number from the radio button's name, starting at the 7th character. Example:
    ''' "OptMod3" gives "3", so ModInd becomes 3.
    ''' </summary>
    Private Sub SetModOpt(sender As Object, e As RoutedEventArgs)
        On Error Resume Next
        Dim Opt As RadioButton = sender
        ModInd = CInt(Mid(Opt.Name, 7))
    End Sub

    Private Sub LstModules_SelectionChanged(sender As Object, e As EventArgs) Handles LstModules.SelectionChanged
        On Error Resume Next

        If IsBlocked Then Exit Sub
        ' When ModuleIsSaved returns False, the selection is dropped and the editor keeps its
        ' current contents.
        If ModuleIsSaved() = False Then
            LstModules.SelectedIndex = -1
            Exit Sub
        End If

        IsBlocked = True
        ' Clearing first leaves blank any slot that the stored codes do not fill.
        ClearModFields()

        TxtMod.Text = CType(LstModules.SelectedItem, ListItem).ListItemNme
        Dim ID As Integer = CType(LstModules.SelectedItem, ListItem).ListItemID
        Dim S As String = CType(LstModules.SelectedItem, ListItem).ListItemTag

        IndxM = LstModules.SelectedIndex
        BtTestMod.Tag = CStr(ID)

        Dim Indx As New Integer
        Dim i As Integer
        Dim TxtBox As TextBox
        ' i takes the values 1, 5, 9, 13 and 17, reading five 4-character codes into LbCall1 to
        ' LbCall5. Example: a tag starting "01230456" then "0000" puts 123 in slot 1 and 456 in
        ' slot 2, then stops at the third code.
        For i = 1 To 17 Step 4
            Indx = Indx + 1
            ID = CInt(Mid(S, i, 4))
            If ID = 0 Then Exit For
            TxtBox = GrdModules.FindName("LbCall" & CStr(Indx))
            ' Text shows the command name and Tag keeps the numeric code.
            TxtBox.Text = Main.GetCmdName(ID)
            TxtBox.Tag = CStr(ID)
        Next

        SaveFlag(False)
        IsNewMod = False ' do not look for replacement
        IsBlocked = False
    End Sub

    Private Sub ComModCalls_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ComModCalls.SelectionChanged
        On Error Resume Next
        ' The guard is needed because ApplyModCmd resets SelectedIndex to -1, which raises this
        ' event again.
        If ComModCalls.SelectedIndex > -1 Then ApplyModCmd("calls")
    End Sub

    Private Sub ComModActs_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ComModActs.SelectionChanged
        On Error Resume Next
        If ComModActs.SelectedIndex > -1 Then ApplyModCmd("acts")
    End Sub

    ''' <summary>
    ''' Writes the picked combo entry, as name and code, into the slot chosen by ModInd.
    ''' </summary>
    Private Sub ApplyModCmd(lst As String)
        On Error Resume Next
        If ModInd = 0 Then Exit Sub
        Dim i As Integer
        Dim S As String
        Dim Cbox As ComboBox
        Cbox = ComModActs
        If lst = "calls" Then Cbox = ComModCalls
        S = CType(Cbox.SelectedItem, ListItem).ListItemNme
        ' The blank placeholder gives code 0, which empties the slot.
        If Trim(S) = "" Then
            i = 0
        Else
            i = CType(Cbox.SelectedItem, ListItem).ListItemID
        End If

        Select Case ModInd
            Case 1
                LbCall1.Text = Trim(S)
                LbCall1.Tag = CStr(i)
            Case 2
                LbCall2.Text = Trim(S)
                LbCall2.Tag = CStr(i)
            Case 3
                LbCall3.Text = Trim(S)
                LbCall3.Tag = CStr(i)
            Case 4
                LbCall4.Text = Trim(S)
                LbCall4.Tag = CStr(i)
            Case 5
                LbCall5.Text = Trim(S)
                LbCall5.Tag = CStr(i)
        End Select

        SaveFlag(True)
        ' Resetting both combos lets the same entry be picked again, because SelectionChanged is
        ' raised only when the selection actually changes.
        ComModActs.SelectedIndex = -1
        ComModCalls.SelectedIndex = -1
        SaveFlag(True)

    End Sub

End Class
