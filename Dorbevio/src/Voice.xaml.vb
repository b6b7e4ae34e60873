' Provides the code behind a voice command editor. It packs option controls into a 17-character
' flag string and restores them from it. It filters the command list as the user types and tracks
' whether the alias boxes differ from the stored command. It also checks edited aliases and writes
' them to the database. IsBlocked is raised around changes made in code, and the handlers that
' check it then ignore the change. SaveFlag records which editor has unsaved changes, and
' SaveCommand reads CmdChanged to decide whether to prompt. Option Compare Text makes every string
' = and <> in this file ignore case.
Option Compare Text

Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Controls


Partial Public Class MainWindow2
    Inherits System.Windows.Window

    ''' <summary>
    ''' OptSet False copies the control states into SelOptions, and True copies SelOptions back into
    ''' the controls. Position 5 is always written as 0 and is never read back. On Error Resume Next
    ''' lets a missing or short string leave the remaining controls untouched.
    ''' </summary>
    Private Sub GetOptions(ByVal OptSet As Boolean)
        On Error Resume Next
        Select Case OptSet
            Case False
                ' The string starts as 17 zeros, and each checked control sets its own position.
                ' For example, with only OptTypeAll and ChkAlias checked the result is
                ' "10000000000000010".
                SelOptions = "00000000000000000"
                If OptTypeAll.IsChecked Then Mid$(SelOptions, 1, 1) = "1"
                If OptTypeCalls.IsChecked Then Mid$(SelOptions, 2, 1) = "1"
                If OptTypeActs.IsChecked Then Mid$(SelOptions, 3, 1) = "1"
                If OptTypeDorbevio.IsChecked Then Mid$(SelOptions, 4, 1) = "1"
                Mid$(SelOptions, 5, 1) = "0"
                If OptTypeWinVoice.IsChecked Then Mid$(SelOptions, 6, 1) = "1"
                If OptCallsAll.IsChecked Then Mid$(SelOptions, 7, 1) = "1"
                If OptCallsSet.IsChecked Then Mid$(SelOptions, 8, 1) = "1"
                If OptCallsSelected.IsChecked Then Mid$(SelOptions, 9, 1) = "1"
                If ChkCalls1.IsChecked Then Mid$(SelOptions, 10, 1) = "1"
                If ChkCalls2.IsChecked Then Mid$(SelOptions, 11, 1) = "1"
                If ChkCalls3.IsChecked Then Mid$(SelOptions, 12, 1) = "1"
                If ChkCalls4.IsChecked Then Mid$(SelOptions, 13, 1) = "1"
                If ChkCalls7.IsChecked Then Mid$(SelOptions, 14, 1) = "1"
                If ChkCalls8.IsChecked Then Mid$(SelOptions, 15, 1) = "1"
                If ChkAlias.IsChecked Then Mid$(SelOptions, 16, 1) = "1"
                If ChkIndent.IsChecked Then Mid$(SelOptions, 17, 1) = "1"

            Case True
                ' IsBlocked stays raised while the checked states are set, so handlers that check
                ' it ignore these changes.
                IsBlocked = True
                If Mid$(SelOptions, 1, 1) = "1" Then OptTypeAll.IsChecked = True Else OptTypeAll.IsChecked = False
                If Mid$(SelOptions, 2, 1) = "1" Then OptTypeCalls.IsChecked = True Else OptTypeCalls.IsChecked = False
                If Mid$(SelOptions, 3, 1) = "1" Then OptTypeActs.IsChecked = True Else OptTypeActs.IsChecked = False
                If Mid$(SelOptions, 4, 1) = "1" Then OptTypeDorbevio.IsChecked = True Else OptTypeDorbevio.IsChecked = False
                If Mid$(SelOptions, 6, 1) = "1" Then OptTypeWinVoice.IsChecked = True Else OptTypeWinVoice.IsChecked = False
                If Mid$(SelOptions, 7, 1) = "1" Then OptCallsAll.IsChecked = True Else OptCallsAll.IsChecked = False
                If Mid$(SelOptions, 8, 1) = "1" Then OptCallsSet.IsChecked = True Else OptCallsSet.IsChecked = False
                If Mid$(SelOptions, 9, 1) = "1" Then OptCallsSelected.IsChecked = True Else OptCallsSelected.IsChecked = False
                If Mid$(SelOptions, 10, 1) = "1" Then ChkCalls1.IsChecked = True Else ChkCalls1.IsChecked = False
                If Mid$(SelOptions, 11, 1) = "1" Then ChkCalls2.IsChecked = True Else ChkCalls2.IsChecked = False
                If Mid$(SelOptions, 12, 1) = "1" Then ChkCalls3.IsChecked = True Else ChkCalls3.IsChecked = False
                If Mid$(SelOptions, 13, 1) = "1" Then ChkCalls4.IsChecked = True Else ChkCalls4.IsChecked = False
                If Mid$(SelOptions, 14, 1) = "1" Then ChkCalls7.IsChecked = True Else ChkCalls7.IsChecked = False
                If Mid$(SelOptions, 15, 1) = "1" Then ChkCalls8.IsChecked = True Else ChkCalls8.IsChecked = False
                If Mid$(SelOptions, 16, 1) = "1" Then ChkAlias.IsChecked = True Else ChkAlias.IsChecked = False
                ' Position 17 sets the indent box and also the list background: white when
                ' indenting, AliceBlue when not.
                If Mid$(SelOptions, 17, 1) = "1" Then
                    LstCommands.Background = Brushes.White
                    ChkIndent.IsChecked = True
                Else
                    ChkIndent.IsChecked = False
                    LstCommands.Background = Brushes.AliceBlue
                End If
                IsBlocked = False
        End Select

    End Sub

    ''' <summary>
    ''' Enables or disables OptCallsAll and the call check boxes together. OptCallsSet and
    ''' OptCallsSelected keep their current state.
    ''' </summary>
    Private Sub OptCallsEnable(ByVal CallsEnable As Boolean)

        Select Case CallsEnable
            Case False
                OptCallsAll.IsEnabled = False
                ChkCalls1.IsEnabled = False
                ChkCalls2.IsEnabled = False

                ChkCalls1.IsEnabled = False
                ChkCalls2.IsEnabled = False
                ChkCalls3.IsEnabled = False
                ChkCalls4.IsEnabled = False
                ChkCalls7.IsEnabled = False
                ChkCalls8.IsEnabled = False

            Case True
                OptCallsAll.IsEnabled = True
                ChkCalls1.IsEnabled = True
                ChkCalls2.IsEnabled = True

                ChkCalls1.IsEnabled = True
                ChkCalls2.IsEnabled = True
                ChkCalls3.IsEnabled = True
                ChkCalls4.IsEnabled = True
                ChkCalls7.IsEnabled = True
                ChkCalls8.IsEnabled = True

        End Select

    End Sub

    ''' <summary>
    ''' Escape reselects the current command. Setting the index to -1 under IsBlocked and then back
    ''' to IndxC with IsBlocked cleared raises SelectionChanged for the same item again.
    ''' </summary>
    Private Sub TxtSearch_KeyDown(sender As Object, e As KeyEventArgs) Handles TxtSearch.KeyDown
        On Error Resume Next
        If e.Key = Key.Escape Then
            IndxC = LstCommands.SelectedIndex
            IsBlocked = True
            LstCommands.SelectedIndex = -1
            IsBlocked = False
            LstCommands.SelectedIndex = IndxC
        End If

    End Sub

    Private Sub TxtSearch_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles TxtSearch.MouseDoubleClick
        TxtSearch.Text = ""
    End Sub

    ''' <summary>
    ''' Filters the command names as the user types. Prefix matches and inner matches go to
    ''' LstSearch, and the first prefix match becomes the selected command.
    ''' </summary>
    Private Sub TxtSearch_TextChanged(sender As Object, e As TextChangedEventArgs) Handles TxtSearch.TextChanged
        If IsBlocked Then Exit Sub
        On Error Resume Next

        ' Any unsaved alias edit is offered for saving first. A result of 4 (the user chose to go
        ' back) or 5 (a check failed) ends the search, so the edit is not lost to a new selection.
        Result = SaveCommand(True)
        If Result > 3 Then
            TxtSearch.AppendText("")
            Exit Sub
        End If

        Dim CmdNme As String
        Dim CmdItemID As Integer
        Dim CmdIndx As Integer
        Dim CmdTag As String
        LstSearch.Items.Clear()
        GrdSearch.Visibility = Visibility.Hidden
        ' The text is lowercased once, and each name is lowercased before comparing, so matching
        ' ignores case.
        Dim F1 As String = TxtSearch.Text.ToLower
        ' A blank search selects the first command and leaves the results grid hidden.
        If Trim$(F1) = "" Then
            LstCommands.SelectedIndex = 0
            Exit Sub
        End If

        ' -1 means no prefix match has been recorded. It leaves the command list without a
        ' selection.
        Dim FirstIndx = -1
        For CmdIndx = 0 To LstCommands.Items.Count - 1
            CmdNme = CType(LstCommands.Items(CmdIndx), MainModule.ListItem).ListItemNme
            ' Process any similar words first
            If Len(Trim$(CmdNme)) >= Len(F1) Then         ' Search entry must be length available
                ' The length test above keeps Substring in range. For example, "sq" matches
                ' "Square Thru", and the first such index becomes FirstIndx.
                If Trim$(CmdNme).Substring(0, Len(F1)).ToLower = F1 Then
                    If FirstIndx = -1 Then FirstIndx = CmdIndx
                    CmdItemID = CType(LstCommands.Items(CmdIndx), MainModule.ListItem).ListItemID
                    CmdTag = CType(LstCommands.Items(CmdIndx), MainModule.ListItem).ListItemTag
                    LstSearch.Items.Add(New MainModule.ListItem(CmdItemID, CmdTag, CmdNme))
                End If
            End If

            ' Process any pattern words
            If Len(F1) > 2 Then
                Dim StrLoc As Integer

                ' Inner matches are only sought for searches longer than two characters. StrLoc >
                ' 0 excludes a match at position 0, so a name that matched by prefix is not added
                ' twice. For example, "thru" is found at 7 in "square thru".
                StrLoc = Trim$(CmdNme).ToLower.IndexOf(F1)
                If StrLoc > 0 And Len(Trim$(CmdNme)) > 2 Then
                    CmdItemID = CType(LstCommands.Items(CmdIndx), MainModule.ListItem).ListItemID
                    CmdTag = CType(LstCommands.Items(CmdIndx), MainModule.ListItem).ListItemTag
                    LstSearch.Items.Add(New MainModule.ListItem(CmdItemID, CmdTag, CmdNme))
                End If

            End If
        Next

        ' The selection is set under IsBlocked, so the change raises no follow-up processing from
        ' handlers that check the flag.
        IsBlocked = True
        Select Case FirstIndx
            Case -1 : LstCommands.SelectedIndex = -1
            Case Else
                LstCommands.SelectedIndex = FirstIndx
        End Select
        IsBlocked = False

        ' The results grid appears only when something matched.
        If LstSearch.Items.Count > 0 Then GrdSearch.Visibility = Visibility.Visible
        TxtSearch.Focus()
        If TxtSearch.Text <> "" Then TxtSearch.AppendText("")

    End Sub

    ''' <summary>
    ''' Selects the command whose trimmed name equals the chosen result, comparing without case, and
    ''' stops at the first match. With nothing selected, the cast fails and On Error Resume Next
    ''' skips the error.
    ''' </summary>
    Private Sub LstSearch_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles LstSearch.SelectionChanged
        On Error Resume Next
        Dim F1 As String
        F1 = Trim$(CType(LstSearch.SelectedItem, MainModule.ListItem).ListItemNme)
        For C As Integer = 0 To LstCommands.Items.Count - 1
            If Trim$(CType(LstCommands.Items(C), MainModule.ListItem).ListItemNme) = F1 Then
                ' Clearing to -1 first makes SelectionChanged fire even when that command is
                ' already selected.
                LstCommands.SelectedIndex = -1
                LstCommands.SelectedIndex = C
                Exit For
            End If
        Next

    End Sub

    ''' <summary>
    ''' Ignores edits made in code, and otherwise recomputes whether the alias boxes hold unsaved
    ''' changes.
    ''' </summary>
    Private Sub CmdTxtChanged()
        If IsBlocked Then Exit Sub
        CheckChanges()

    End Sub

    Private Sub CmdTxtEnter(sender As Object, e As KeyEventArgs)
        ' Escape saves with no confirmation prompt.
        If e.Key = Key.Escape Then Result = SaveCommand(False)

    End Sub

    ''' <summary>
    ''' Marks the command as changed when the six aliases, joined and compared without case, differ
    ''' from CommandNames 1 to 6, or when the enable box differs from CommandCheck. It clears the
    ''' changed state when both match.
    ''' </summary>
    Private Sub CheckChanges()

        Dim SrcCmd As String = CommandNames(1) & CommandNames(2) & CommandNames(3) & _
            CommandNames(4) & CommandNames(5) & CommandNames(6)

        Dim Cmd As String = Trim$(Txt1.Text) & Trim$(Txt2.Text) & _
        Trim$(Txt3.Text) & Trim$(Txt4.Text) & Trim$(Txt5.Text) & Trim$(Txt6.Text)

        ' With all six aliases blank, the enable box is forced on, since a command with no aliases
        ' cannot replace its default. IsBlocked keeps DefChanged from reacting.
        If Trim$(Cmd) = "" Then
            IsBlocked = True
            ChkEnable.IsChecked = True
            IsBlocked = False
        End If

        Dim Chk As Boolean = CommandCheck
        Dim Chk1 As Boolean? = ChkEnable.IsChecked
        ' Chk1 is nullable, so an indeterminate enable box makes Chk2 Nothing. Ntry is then not
        ' True, and the command counts as changed.
        Dim Chk2 As Boolean? = (Chk = Chk1)

        Dim Ntry As Boolean?
        If SrcCmd.ToLower <> Cmd.ToLower Then
            Ntry = False
        Else
            Ntry = Chk2
        End If

        If Ntry = True Then SaveFlag(False) Else SaveFlag(True)

    End Sub

    ''' <summary>
    ''' Puts the stored name, aliases and enable state back into the boxes without firing change
    ''' handling, then clears the changed flag.
    ''' </summary>
    Private Sub RestoreCommandNames()
        IsBlocked = True
        ChkEnable.IsChecked = CommandCheck
        Txt0.Text = CommandNames(0)
        Txt1.Text = CommandNames(1)
        Txt2.Text = CommandNames(2)
        Txt3.Text = CommandNames(3)
        Txt4.Text = CommandNames(4)
        Txt5.Text = CommandNames(5)
        Txt6.Text = CommandNames(6)
        IsBlocked = False
        SaveFlag(False)
    End Sub

    Private Sub DefChanged()
        On Error Resume Next
        If IsBlocked Then Exit Sub
        ' Unchecking enable requires at least one alias. Otherwise the user is warned and the box
        ' is re-checked under IsBlocked.
        If ChkEnable.IsChecked = False Then
            ' If not enabled then must have some text for new command
            If Trim$(Txt1.Text) = "" And Trim$(Txt2.Text) = "" And _
                Trim$(Txt3.Text) = "" And Trim$(Txt4.Text) = "" And _
                Trim$(Txt5.Text) = "" And Trim$(Txt6.Text) = "" Then
                Msg = "Need at least one alias to replace default command!"
                Main.CallMessage(1, 2, 2, "Voice Edit Commands", "")
                IsBlocked = True : ChkEnable.IsChecked = True : IsBlocked = False
                Exit Sub
            End If
        End If
        CheckChanges()

    End Sub

    ''' <summary>
    ''' Mode True marks changes as pending and colours the save button salmon, and False clears them
    ''' back to grey. ModEdit picks the editor: 0 uses CmdChanged and BtSave, while 1 and 2 share
    ''' BtSaveMod, and clearing them also whitens TxtMod. Any other ModEdit value does nothing.
    ''' </summary>
    Private Sub SaveFlag(ByVal Mode As Boolean)
        On Error Resume Next
        Select Case Mode
            Case False
                Select Case ModEdit
                    Case 0 : CmdChanged = False : BtSave.Background = Brushes.LightGray
                    Case 1 : ModChanged = False : BtSaveMod.Background = Brushes.LightGray : TxtMod.Background = Brushes.White
                    Case 2 : PtrChanged = False : BtSaveMod.Background = Brushes.LightGray : TxtMod.Background = Brushes.White
                End Select

            Case True
                Select Case ModEdit
                    Case 0 : CmdChanged = True : BtSave.Background = Brushes.LightSalmon
                    Case 1 : ModChanged = True : BtSaveMod.Background = Brushes.LightSalmon
                    Case 2 : PtrChanged = True : BtSaveMod.Background = Brushes.LightSalmon
                End Select

        End Select

    End Sub

    ''' <summary>
    ''' Return codes: 0 means no changes, 1 means the user discarded them, 2 means saved, 3 means
    ''' the write failed and the boxes were restored, 4 means the user chose to go back, and 5 means
    ''' a check failed.
    ''' </summary>
    Private Function SaveCommand(ByVal Confirm As Boolean) As Integer

        If CmdChanged = False Then
            Return 0    ' No changes to save
        End If

        ' The index is taken before ListCommands rebuilds the list, so the same position can be
        ' reselected afterwards.
        Dim LstItem As Integer = IndxC  ' In case changes to listing...select changed entry
        Dim Flag As Boolean = False
        Dim CmdRow As Integer

        If Confirm Then
            Msg = "Save changes to '" & CommandNames(0) & "'?"
            Main.CallMessage(2, 13, 4, "Voice Save Command", "")
            ' MsgCode is read after CallMessage. Code 2, like any value not listed, falls through
            ' to the save.
            Select Case MsgCode
                Case 1 : BtSave.Background = Brushes.LightSalmon : Return 4  ' Handle the response here...go back
                Case 2
                Case 3 : SaveFlag(False) : Return 1
            End Select
        End If

        ' Items(0) holds the command's own name. It is compared against each alias, but it is not
        ' length-checked or written back.
        Dim Items(6) As String, CItem As String
        Items(0) = Txt0.Text
        Items(1) = Trim$(Txt1.Text) : Items(2) = Trim$(Txt2.Text)
        Items(3) = Trim$(Txt3.Text) : Items(4) = Trim$(Txt4.Text)
        Items(5) = Trim$(Txt5.Text) : Items(6) = Trim$(Txt6.Text)

        ' Each non-blank alias needs at least 3 characters and must differ, ignoring case, from
        ' the name and from the other aliases. For example, "ab" is rejected, as are "Swing Thru"
        ' together with "swing thru".
        For Nbr As Integer = 1 To 6
            CItem = Items(Nbr)
            If CItem <> "" Then
                If Len(CItem) < 3 Then
                    Msg = "A command must have at least 3 characters"
                    Main.CallMessage(1, 2, 2, "Voice Save Command", "")
                    Return 5
                End If
                For M As Integer = 0 To 6
                    If Nbr <> M And Items(M).ToLower = CItem.ToLower Then
                        Msg = "'" & CItem & "' already exists in this command"
                        Main.CallMessage(1, 2, 2, "Voice Save Command", "")
                        Return 5
                    End If
                Next
            End If
        Next

        ' Check if item is already a pattern
        Dim Dset As New DataSet
        Dim Dapt As OleDbDataAdapter
        ' Rows with IDs 1 to 1499 are patter entries. Column 1 is compared with each alias.
        Dim Cmdx As String = "SELECT * FROM Patter WHERE ID > 0 AND ID < 1500 ORDER BY ID;"
        Dapt = New OleDbDataAdapter(Cmdx, Connection)
        Dapt.MissingSchemaAction = MissingSchemaAction.AddWithKey
        Dapt.Fill(Dset, "Patter")

        For Nbr As Integer = 1 To 6
            CItem = Items(Nbr)
            For M As Integer = 0 To Dset.Tables("Patter").Rows.Count - 1
                If Dset.Tables("Patter").Rows(M).Item(1).ToString.ToLower = CItem.ToLower Then
                    Msg = "'" & CItem & "' already exists as patter"
                    Main.CallMessage(1, 2, 2, "Voice Save Command", "")
                    Return 5
                End If
            Next
        Next

        ' Check if item is already a Mini-module
        Dset = New DataSet
        ' IDs above 1500 hold mini-modules, so an ID of exactly 1500 falls in neither check.
        Cmdx = "SELECT * FROM Patter WHERE ID > 1500 ORDER BY ID;"
        Dapt = New OleDbDataAdapter(Cmdx, Connection)
        Dapt.MissingSchemaAction = MissingSchemaAction.AddWithKey
        Dapt.Fill(Dset, "Patter")

        For Nbr As Integer = 1 To 6
            CItem = Items(Nbr)
            For M As Integer = 0 To Dset.Tables("Patter").Rows.Count - 1
                If Dset.Tables("Patter").Rows(M).Item(1).ToString.ToLower = CItem.ToLower Then
                    Msg = "This phrase already exists as a mini-module."
                    Main.CallMessage(1, 2, 2, "Voice Save Command", "")
                    Return 5
                End If
            Next
        Next

        ' Check if item is alrerady in a command
        Dset = New DataSet
        ' SetCmdQuery(0) fills CmdQuery, and that query's rows are searched for clashes with other
        ' commands.
        SetCmdQuery(0)
        Dapt = New OleDbDataAdapter(CmdQuery, Connection)
        Dapt.Fill(Dset, "Calls")
        Dim Row As Integer
        Dim CurCmd As String

        For Row = 0 To Dset.Tables("Calls").Rows.Count - 1
            ' The edited command's own row is remembered as CmdRow and skipped, so its current
            ' aliases do not count as clashes.
            If CInt(Dset.Tables("Calls").Rows(Row).Item(0)) = CommandID Then
                CmdRow = Row
                Continue For
            End If
            For Nbr As Integer = 1 To 6
                CItem = Items(Nbr)
                ' Columns 2 to 8 hold the name and six aliases, and column 2 names the clashing
                ' command in the message.
                For M As Integer = 2 To 8
                    CurCmd = Trim$(Dset.Tables("Calls").Rows(Row).Item(M).ToString).ToLower
                    If CurCmd <> "" And CurCmd = CItem.ToLower Then
                        ' A clash with "swing" gets its own explanation instead of the generic
                        ' one.
                        If CurCmd = "swing" Then
                            Msg = "'Swing' is a call in A1 that is not the same as 'Swing your Partner'."
                            Msg = Msg & vbCrLf & "Do not use 'Swing' as an alias in MS."
                        Else
                            Msg = "'" & CItem & "' already exists in " & Dset.Tables("Calls").Rows(Row).Item(2).ToString
                        End If
                        Main.CallMessage(1, 2, 2, "Voice Save Command", "")
                        Return 5
                    End If
                Next
            Next
        Next

        ' The changed flag is cleared before writing. On failure, RestoreCommandNames clears it as
        ' well.
        SaveFlag(False)

        Try
            For Nbr As Integer = 1 To 6
                CItem = Items(Nbr)
                ' Aliases 1 to 6 go to columns 3 to 8, and column 9 stores the enable state.
                Dset.Tables("Calls").Rows(CmdRow).Item(Nbr + 2) = CItem
            Next
            Dset.Tables("Calls").Rows(CmdRow).Item(9) = CBool(ChkEnable.IsChecked)
            ' Creating the builder attaches generated UPDATE commands to Dapt, and Update then
            ' uses them to write the changed row.
            Dim cb = New OleDbCommandBuilder(Dapt)
            Dapt.Update(Dset, "Calls")
        Catch ex As Exception
            Msg = "Could not save command"
            Main.CallMessage(1, 2, 2, "Voice Save Command", "")
            RestoreCommandNames()
            Return 3
        End Try

        ' The list is rebuilt so the new aliases show. Any error from reselecting the old index is
        ' ignored.
        ListCommands()
        Try
            LstCommands.SelectedIndex = LstItem
        Catch

        End Try

        ' Flags that voice data changed and enables BtUpdate.
        VoiceChanged = True
        BtUpdate.IsEnabled = True

        Return 2

    End Function


End Class
