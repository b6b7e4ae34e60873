' Handles clicks on the editor window's images, radio buttons, buttons and check boxes, choosing
' the action from each control's name after its type prefix, and builds the command list from an
' OLE DB query. The radio buttons and call check boxes set SelList, a 14-character mask whose Nth
' character decides whether calls of group N are listed; ListCommands reads that mask, and
' selecting a row loads its record into the edit fields. The shared IsBlocked flag is raised
' around changes made in code so that guarded handlers ignore them. Pending edits pass through
' SaveCommand or SaveOK before the list or selection changes. Option Compare Text makes the string
' comparisons here case-insensitive.
Option Compare Text
Imports System.Xml.Linq
Imports System.Data
Imports System.Data.OleDb.OleDbDataAdapter
Imports System.Data.OleDb.OleDbCommand
Imports System.Data.OleDb.OleDbConnection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media
Imports System.Speech.Synthesis
Partial Public Class MainWindow2
    Inherits System.Windows.Window


    Private Sub ImgClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        On Error Resume Next
        Dim Img As Controls.Image = sender
        ' Mid from position 4 drops a three-character prefix, so an image named with that prefix
        ' followed by "Larger" selects the first case.
        Dim CtlName As String = Mid(Img.Name, 4)
        Select Case CtlName
            Case "Larger"
                ' Scale moves in steps of 0.05 and only while it is below 2.5 (or above 0.4 for
                ' Smaller), so repeated clicks stop near those limits; from 1.0, one Larger click
                ' gives 1.05.
                If VScl < 2.5 Then VScl += 0.05
                SetWinSize()
            Case "Smaller"
                If VScl > 0.4 Then VScl -= 0.05
                SetWinSize()
            Case "Listen"
                If Pause = True Then SetPause(False) Else SetPause(True)
            Case "Select"
                ScrlTimer.Stop()
                ' A SaveCommand result above 3 means the pending edit was not resolved, so the
                ' current selection is kept as it is.
                Result = SaveCommand(True)
                If Result > 3 Then Exit Sub
                If LstCommands.Items.Count > 1 Then
                    Dim Indx As Integer = LstCommands.SelectedIndex
                    If Indx > -1 Then
                        ' Clearing the index and setting it back forces SelectionChanged to fire
                        ' for the same row, which reloads its record into the fields.
                        LstCommands.SelectedIndex = -1
                        LstCommands.SelectedIndex = Indx
                    End If
                End If
            Case "ToTop"
                ScrollToTop()
            Case "Up"
                ScrollUp()
            Case "Stop"
                ScrlTimer.Stop()
            Case "Down"
                ScrollDown()
            Case "ToBottom"
                ScrollToBottom()
        End Select
    End Sub

    Private Sub Options(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        On Error Resume Next
        Dim Opt As Controls.RadioButton = sender
        ' As in ImgClick, a three-character prefix is dropped to get the case name.
        Dim CtlName As String = Mid(Opt.Name, 4)
        Select Case CtlName
            Case "TypeAll"
                ' IsBlocked is raised below whenever this code changes radio buttons or check
                ' boxes itself, so those changes return here without rebuilding.
                If IsBlocked = True Then Exit Sub
                Select Case OptTypeAll.IsChecked
                    Case False
                        ' Leaving the all-commands view turns indentation back on without letting
                        ' IndentChanged rebuild the list.
                        IsBlocked = True : ChkIndent.IsChecked = True : IsBlocked = False
                    Case True
                        OptCallsEnable(False)
                        IsBlocked = True
                        OptCallsAll.IsChecked = True
                        ChkIndent.IsChecked = False
                        IsBlocked = False
                        ' Each character of SelList stands for one Group_ID; with this mask,
                        ' groups 1-4, 7, 8 and 11-14 are listed.
                        SelList = "11110011001111"
                        Select Case ChkIndent.IsChecked
                            Case False
                                LbType.Content = "ALL COMMANDS A-Z"
                            Case True
                                LbType.Content = "ALL COMMANDS"
                        End Select
                        ListCommands()
                End Select
            Case "TypeCalls"
                ' Radio buttons also raise this handler when they become unchecked, so only the
                ' newly checked one carries on.
                If OptTypeCalls.IsChecked = False Or IsBlocked = True Then Exit Sub
                OptCallsEnable(True)
                If OptCallsAll.IsChecked = True Then : SelList = "11110011001000" : LbType.Content = "ALL CALLS" : End If
                ' Five zeros are appended to CallGroups, so the last five positions of this mask
                ' are always off.
                If OptCallsSet.IsChecked = True Then : SelList = MainModule.CallGroups & "00000" : LbType.Content = "DORBEVIO CALLS" : End If
                If OptCallsSelected.IsChecked = True Then : SelList = SelChecks : LbType.Content = "SELECTED CALLS" : End If
                ListCommands()
            Case "TypeActs"
                If OptTypeActs.IsChecked = False Or IsBlocked = True Then Exit Sub
                SelList = "00000000000100"
                OptCallsEnable(False)
                LbType.Content = "ACTIVES"
                ListCommands()
            Case "TypeDorbevio"
                If OptTypeDorbevio.IsChecked = False Or IsBlocked = True Then Exit Sub
                SelList = "00000000000010"
                OptCallsEnable(False)
                LbType.Content = "DORBEVIO BUTTONS"
                ListCommands()
            Case "TypeWinVoice"
                If OptTypeWinVoice.IsChecked = False Or IsBlocked = True Then Exit Sub
                SelList = "00000000000001"
                OptCallsEnable(False)
                LbType.Content = "VOICE BUTTONS"
                ListCommands()
            Case "CallsAll"
                If OptCallsAll.IsChecked = False Or IsBlocked = True Then Exit Sub
                ' Choosing a calls sub-option also checks the calls type button, blocked so that
                ' the TypeCalls case does not run a second rebuild.
                IsBlocked = True : OptTypeCalls.IsChecked = True : IsBlocked = False
                SelList = "11110011001000"
                LbType.Content = "ALL CALLS"
                ListCommands()
            Case "CallsSet"
                If OptCallsSet.IsChecked = False Or IsBlocked = True Then Exit Sub
                IsBlocked = True : OptTypeCalls.IsChecked = True : IsBlocked = False
                SelList = MainModule.CallGroups & "00000"
                LbType.Content = "DORBEVIO CALLS"
                ListCommands()
            Case "CallsSelected"
                If OptCallsSelected.IsChecked = False Or IsBlocked = True Then Exit Sub
                IsBlocked = True : OptTypeCalls.IsChecked = True : IsBlocked = False
                SelList = SelChecks
                LbType.Content = "SELECTED CALLS"
                ListCommands()
        End Select

    End Sub

    Private Sub Buttons(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        On Error Resume Next
        ' While IsLoad is set, button clicks are ignored.
        If IsLoad = True Then Exit Sub
        Dim btn As Controls.Button = sender
        Dim Cmd As Integer
        ' Button names carry a two-character prefix, so Mid starts at position 3.
        Dim CtlName As String = Mid(btn.Name, 3)
        Select Case CtlName
            Case "ShowAll"
            Case "Save" : SaveOK()
            Case "Clear"
                ScrlTimer.Stop()
                Result = SaveCommand(True)
                If Result > 3 Then Exit Sub
                TxtSearch.Text = ""
            Case "Help"
            Case "Reset" : RestoreCommandNames() : SaveFlag(False)
            Case "Update" : If VoiceChanged = True Then UpdateVoice(True)
            Case "Modules" : EditMods(1)
            Case "Patter" : EditMods(2)
            Case "CloseMod" : EditMods(0)
            Case "SaveMod"
                ' ModEdit 1 is the module editor; any other value here saves or deletes in the
                ' patter editor.
                If ModEdit = 1 Then
                    ModuleIsSaved()
                Else
                    SavePatter(False, False)
                End If
            Case "DeleteMod"
                If ModEdit = 1 Then
                    DeleteModule()
                Else
                    DeletePatter()
                End If
            Case "AddMod" : AddMod()
            Case "SearchClose"
                GrdSearch.Visibility = Visibility.Hidden
            Case "SendCommand"
                Cmd = CType(LstCommands.SelectedItem, MainModule.ListItem).ListItemID
                ' Only commands with an ID below 1200 are sent, matching the rule that enables
                ' BtSendCommand when a row is selected.
                If Cmd < 1200 Then Main.VoiceCmdReceived(Cmd, Txt0.Text)
            Case "TestMod"
                Cmd = CType(LstModules.SelectedItem, MainModule.ListItem).ListItemID
                CtlName = CType(LstModules.SelectedItem, MainModule.ListItem).ListItemNme
                Main.VoiceCmdReceived(Cmd, CtlName)
            Case "ClearMod"
                ' Fields are cleared only once any module edit has been saved.
                If ModuleIsSaved() = False Then Exit Sub
                ClearModFields()
        End Select
    End Sub

    Private Sub CheckBoxes(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        On Error Resume Next
        If IsLoad = True Then Exit Sub
        Dim ChkBox As Controls.CheckBox = sender
        Dim CtlName As String = Mid(ChkBox.Name, 4)
        Select Case CtlName
            Case "OnTop"
                Select Case ChkOnTop.IsChecked
                    Case True : Me.Topmost = True
                    Case Else : Me.Topmost = False
                End Select
            Case "ToEditor"
            Case "ShowAlias"
            Case "Indent"
                IndentChanged()
            Case "Alias"
                If IsBlocked = True Then Exit Sub
                ListCommands()
            Case "Enable"
                DefChanged()
            Case "AZ" : AZChanged()
        End Select
        ' No case above matches the call check boxes, so any name beginning with "Calls" falls
        ' through to rebuild the selected-calls mask.
        If Mid(CtlName, 1, 5) = "Calls" Then GetCallSelection()
    End Sub

    ''' <summary>
    ''' Returns True when nothing is pending in the current editor or the pending change was saved,
    ''' and False when saving failed or was abandoned. ModEdit 0 is the command editor, 1 modules
    ''' and 2 patter; for any other value, or a SavePatter result other than 0 or 1, the function
    ''' ends without Return and yields False.
    ''' </summary>
    Private Function SaveOK() As Boolean
        On Error Resume Next
        Select Case ModEdit
            Case 0
                If CmdChanged = True Then
                    Result = SaveCommand(False)
                    If Result > 3 Then Return False
                    ' Result 1 puts the stored command names back into the fields before the save
                    ' button is greyed.
                    If Result = 1 Then RestoreCommandNames()
                    BtSave.Background = Brushes.LightGray
                    Return True
                Else : Return True
                End If
            Case 1
                If ModChanged = True Then
                    Select Case ModuleIsSaved()
                        Case False : Return False
                        Case True : BtSaveMod.Background = Brushes.LightGray : Return True
                    End Select
                Else : Return True
                End If
            Case 2
                If PtrChanged = True Then
                    Select Case SavePatter(False, False)
                        Case 0 : BtSaveMod.Background = Brushes.LightGray : Return True
                        Case 1 : Return False
                    End Select
                Else : Return True
                End If
        End Select
    End Function


    Public Sub ListCommands()
        Dim Call_ID As Integer = 0
        Dim Group_ID As Integer = 0
        Dim CommandName As String = ""
        Dim ListName As String = ""
        Dim X As Integer
        Dim Y As Integer
        Dim Active As String = ""
        Dim ds As New DataSet
        Dim adpCh As System.Data.OleDb.OleDbDataAdapter
        ' Any error in the loop jumps to Skip, whose Resume Next goes on with the statement after
        ' the one that failed.
        On Error GoTo Skip

        ' With a pending edit, a SaveCommand result above 3 restores the option buttons and
        ' abandons the rebuild. A result of 2 has already rebuilt the list; 1 and 3 go on to rebuild it.
        If CmdChanged = True Then
            Result = SaveCommand(True)
            If Result > 3 Then
                GetOptions(True)
                Exit Sub
            End If
            If Result = 2 Then Exit Sub
        End If


        ScrlTimer.Stop()

        ' The list and fields are about to be rebuilt from the database, so the unsaved flag is
        ' cleared first.
        SaveFlag(False)

        ' IsBlocked stays raised while rows are removed and added, so SelectionChanged does not
        ' load a record for each change.
        IsBlocked = True
        LstCommands.Items.Clear()

        If ChkIndent.IsChecked = True Then
            LstCommands.Background = Brushes.White
        Else : LstCommands.Background = Brushes.AliceBlue
        End If


        ' With 0 the query is iterated over every row it returns. Column 0 is the call ID, 1 the
        ' group, 2 the main name, 3 to 8 the aliases and 9 the enabled flag.
        SetCmdQuery(0)
        adpCh = New System.Data.OleDb.OleDbDataAdapter(CmdQuery, Connection)
        adpCh.Fill(ds, "Calls")

        For X = 0 To (ds.Tables("Calls").Rows.Count - 1)
            Call_ID = CInt(ds.Tables("Calls").Rows(X).Item(0))
            Group_ID = CInt(ds.Tables("Calls").Rows(X).Item(1))
            ' IDs 111 and 575, rows without a main name, group 14 and IDs 1325 to 1328 are never
            ' listed, whatever the mask says.
            If Call_ID = 111 Or Call_ID = 575 Then Continue For
            If IsDBNull(ds.Tables("Calls").Rows(X).Item(2).ToString) Or ds.Tables("Calls").Rows(X).Item(2).ToString = "" Then Continue For
            If Group_ID = 14 Then Continue For
            If Call_ID > 1324 And Call_ID < 1329 Then Continue For
            CommandName = ds.Tables("Calls").Rows(X).Item(2).ToString
            If CBool(ds.Tables("Calls").Rows(X).Item(9)) = True Then Active = "1" Else Active = "0"
            Select Case ChkIndent.IsChecked
                ' With indentation on, alias rows get four leading spaces so they sit under their
                ' main name.
                Case True : Y = 4
                Case Else : Y = 0
            End Select
            ' Mid reads the mask at the row's group; for example, group 3 under "11110011001000"
            ' reads "1" and is listed, while group 5 reads "0" and is skipped.
            If Mid(SelList, Group_ID, 1) = "1" Then
                Select Case ChkAlias.IsChecked
                    Case False : LstCommands.Items.Add(New MainModule.ListItem(Call_ID, Active, CommandName))
                    Case True
                        ' Alias rows share the call ID of their main row and carry "2" where main
                        ' rows carry "1" or "0" for the enabled state, so selecting an alias loads
                        ' the same record.
                        LstCommands.Items.Add(New MainModule.ListItem(Call_ID, Active, CommandName))
                        For C As Integer = 3 To 8
                            ListName = Trim(ds.Tables("Calls").Rows(X).Item(C).ToString) : If ListName = "" Then Continue For
                            ListName = Space(Y) & ListName : LstCommands.Items.Add(New MainModule.ListItem(Call_ID, "2", ListName))
                        Next
                End Select

            End If
        Next
        IsBlocked = False
        ' The first row is selected only when the list has more than one row; a single-row list is
        ' left without a selection.
        If LstCommands.Items.Count > 1 Then LstCommands.SelectedIndex = 0
        GetOptions(False)
        TxtSearch.Text = ""
        TxtSearch.Focus()
        Exit Sub
Skip:
        Resume Next
    End Sub
    ''' <summary>
    ''' Loads the selected row's record into the seven name fields and the enable box, keeping
    ''' copies in CommandNames and CommandCheck.
    ''' </summary>
    Private Sub LstCommands_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles LstCommands.SelectionChanged
        If IsBlocked = True Then Exit Sub
        Dim Indx As Integer
        Dim ds As New DataSet
        Dim adpCh As System.Data.OleDb.OleDbDataAdapter

        On Error Resume Next

        GrdSearch.Visibility = Visibility.Hidden

        If CmdChanged = True Then
            Dim OldIndex As Integer = IndxC
            Indx = LstCommands.SelectedIndex
            IsBlocked = True
            ' The previous row is put back silently so that SaveCommand acts while the edited
            ' command is still selected; on a result above 3 the selection stays there.
            LstCommands.SelectedIndex = OldIndex
            IsBlocked = False
            Result = SaveCommand(True)
            If Result > 3 Then Exit Sub
            ' Applying the new index raises this handler again before the load below runs.
            LstCommands.SelectedIndex = Indx
        End If

        IndxC = LstCommands.SelectedIndex
        CommandID = CType(LstCommands.SelectedItem, MainModule.ListItem).ListItemID
        IsBlocked = True
        SetCmdQuery(CommandID)

        adpCh = New System.Data.OleDb.OleDbDataAdapter(CmdQuery, Connection)
        adpCh.Fill(ds, "Calls")

        ' Rows(0) is the single record for CommandID; its columns 2 to 8 map to Txt0 to Txt6 in
        ' order.
        Txt0.Text = ds.Tables("Calls").Rows(0).Item(2).ToString
        Txt1.Text = ds.Tables("Calls").Rows(0).Item(3).ToString
        Txt2.Text = ds.Tables("Calls").Rows(0).Item(4).ToString
        Txt3.Text = ds.Tables("Calls").Rows(0).Item(5).ToString
        Txt4.Text = ds.Tables("Calls").Rows(0).Item(6).ToString
        Txt5.Text = ds.Tables("Calls").Rows(0).Item(7).ToString
        Txt6.Text = ds.Tables("Calls").Rows(0).Item(8).ToString

        ChkEnable.IsChecked = CBool(ds.Tables("Calls").Rows(0).Item(9))
        CommandCheck = CBool(ds.Tables("Calls").Rows(0).Item(9))

        CommandNames(0) = Txt0.Text
        CommandNames(1) = Txt1.Text
        CommandNames(2) = Txt2.Text
        CommandNames(3) = Txt3.Text
        CommandNames(4) = Txt4.Text
        CommandNames(5) = Txt5.Text
        CommandNames(6) = Txt6.Text

        IsBlocked = False
        ' IDs from 1200 up cannot be sent as voice commands, so the send button is disabled for
        ' them.
        If CommandID < 1200 Then BtSendCommand.IsEnabled = True Else BtSendCommand.IsEnabled = False
    End Sub

    Private Sub IndentChanged()
        On Error Resume Next
        If IsBlocked = True Then Exit Sub
        Dim SelCmdID As Integer = -1
        Dim CTitle As String = ""
        ' The selected row's ID and trimmed name are kept so the same row can be found again after
        ' the rebuild changes indentation.
        If LstCommands.SelectedIndex > -1 Then SelCmdID = CType(LstCommands.Items(LstCommands.SelectedIndex), MainModule.ListItem).ListItemID : CTitle = Trim(CType(LstCommands.Items(LstCommands.SelectedIndex), MainModule.ListItem).ListItemNme)
        Dim Found As Boolean
        If OptTypeAll.IsChecked = True Then
            Select Case ChkIndent.IsChecked
                Case False : LbType.Content = "ALL COMMANDS A-Z"
                Case True : LbType.Content = "ALL COMMANDS"
            End Select
        End If
        ListCommands()
        For I As Integer = 0 To LstCommands.Items.Count - 1
            ' Names are trimmed because indentation adds four spaces to alias rows; "    Open" and
            ' "Open" match, and the comparison ignores case.
            If Trim(CType(LstCommands.Items(I), MainModule.ListItem).ListItemNme) = CTitle Then : LstCommands.SelectedIndex = I : Found = True : Exit For : End If
        Next
        ' When no name matches, the first row with the same call ID is selected instead.
        If Found = False Then
            For II As Integer = 0 To LstCommands.Items.Count - 1
                If CType(LstCommands.Items(II), MainModule.ListItem).ListItemID = SelCmdID Then LstCommands.SelectedIndex = II : Exit For
            Next
        End If
    End Sub

    Private Sub GetCallSelection()
        On Error Resume Next
        If IsBlocked = True Then Exit Sub
        ' The mask starts with all 14 positions off and each checked box turns on its own
        ' position.
        SelChecks = "00000000000000"
        If ChkCalls1.IsChecked = True Then Mid(SelChecks, 1, 1) = "1"
        ' The first call box also turns on position 11; with boxes 1 and 3 checked the mask
        ' becomes "10100000001000".
        If ChkCalls1.IsChecked = True Then Mid(SelChecks, 11, 1) = "1"
        If ChkCalls2.IsChecked = True Then Mid(SelChecks, 2, 1) = "1"
        If ChkCalls3.IsChecked = True Then Mid(SelChecks, 3, 1) = "1"
        If ChkCalls4.IsChecked = True Then Mid(SelChecks, 4, 1) = "1"
        If ChkCalls7.IsChecked = True Then Mid(SelChecks, 7, 1) = "1"
        If ChkCalls8.IsChecked = True Then Mid(SelChecks, 8, 1) = "1"
        IsBlocked = True
        ' The selected-calls option is checked under IsBlocked, so its radio handler does not
        ' rebuild the list as well.
        OptCallsSelected.IsChecked = True
        IsBlocked = False
        SelList = SelChecks
        ' The list is rebuilt only when the selected-calls option is checked and enabled, which
        ' OptCallsEnable allows only in the calls view.
        If OptCallsSelected.IsChecked And OptCallsSelected.IsEnabled Then
            LbType.Content = "SELECTED CALLS"
            ListCommands()
        End If
    End Sub

End Class
