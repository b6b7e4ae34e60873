' Saves the current routine into the database and drives the modules panel. SavedRoutine fills the
' Messenger dialog from the routine box and the open-button tag, packs every routine list entry
' into one string, and then rewrites an existing row, inserts a row under the lowest free ModID,
' or, for admins, updates a Modules row directly. The module handlers share the IsLoad flag, so
' changes made in code to lists and check boxes do not start ModLoad again. ModButtons sends the
' preview over chat or applies it locally through AppMod, and it ignores the buttons that
' SetModItems has greyed out.
Imports System.Data.OleDb
Imports System.Windows.Controls
Imports System.Windows.Media
Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Returns True when the routine was written, or when the unlicensed check skips the save. Each
    ''' "Return 0" gives False. Under On Error Resume Next a failing statement is skipped and the
    ''' next one runs, until the handler is switched to CleanUp before the table writes.
    ''' </summary>
    Public Function SavedRoutine() As Boolean
        Dim Cmd As OleDbCommandBuilder
        Dim ErrFlag As Boolean = False
        Dim Ad As OleDbDataAdapter
        Dim Ds As DataSet
        Dim RowList() As DataRow
        Dim RowNum As Integer, RowCompare As Integer, RowNext As Integer, RowPrev As Integer
        Dim SQL As String, RowTag As String = "", WorkString As String = "", StringBuild As String, Modstring As String
        Dim Add As Boolean, RbStat As Integer
        Dim CustString As String, CtrlString As String
        If IsNotLicensed() Then Return True
        Add = False
        CustString = ""
        RowTag = ""
        WorkString = ""
        SQL = ""
        Ds = New DataSet
        On Error Resume Next
        ' save or saveas
        If (RoutOpened > 1 And BoxRoutine.Tag.ToString <> "") Then
            ' This runs only when the routine is also open in the Routines editor with its save
            ' tag set to "X". MsgCode 1 ends the save, 2 continues unchanged, 3 discards the
            ' editor preview, and 4 saves the editor preview and then clears it.
            If (CInt(BoxRoutine.Tag.ToString) = CrtRoutID And Routines.BtRoutSave.Tag.ToString = "X") Then
                Msg = "It appears that this routine is open in Routines Editor."
                Msg = Msg & vbNewLine & vbNewLine & "Do you also want to save the changes made there?"

                CallMessage(1, 13, 2, "Save Routine", "")
                Select Case MsgCode
                    Case 1
                        Return 0
                    Case 2

                    Case 3
                        Routines.ClearPreview()
                    Case 4
                        Routines.SavePreview()
                        Routines.ClearPreview()
                End Select
            End If
        End If
        ' These three titles mark a routine that was never stored, so the name is blanked and the
        ' tag is emptied, which later gives RowCompare 0.
        If (BoxRoutine.Text = "New Routine" Or BoxRoutine.Text = "Choreo Player Routine" Or BoxRoutine.Text = "Random Routine") Then
            Messenger.BoxRoutName.Text = ""
            BoxRoutine.Tag = ""
        Else
            Messenger.BoxRoutName.Text = BoxRoutine.Text
        End If
        Messenger.BoxRoutName.Tag = BoxRoutine.Tag.ToString
        If BtRoutOpen.Tag.ToString <> "" Then
            ' The first character of the open-button tag selects the program index. The second
            ' character is a digit that is remapped to a type index, so a tag of "27" gives
            ' program index 2 and type index 1.
            Messenger.ComSetProg.SelectedIndex = Mid(BtRoutOpen.Tag.ToString, 1, 1)
            Select Case CInt(Mid(BtRoutOpen.Tag.ToString, 2, 1))
                Case 0
                    RbStat = 0
                Case 1
                    RbStat = 3
                Case 2
                    RbStat = 4
                Case 3
                    RbStat = 5
                Case 4
                    RbStat = 6
                Case 5
                    RbStat = 7
                Case 6
                    RbStat = 2
                Case 7
                    RbStat = 1
                Case 8
                    RbStat = 8
            End Select
            Messenger.ComSetType.SelectedIndex = RbStat
        End If
        ' In CPMode the type is always forced to index 8, whatever the tag gave.
        If CPMode Then Messenger.ComSetType.SelectedIndex = 8
        ' The tag decides the default option. Zero or empty means save as new, a positive ID means
        ' save over, and a negative ID means save over only for an admin.
        Select Case Val(BoxRoutine.Tag.ToString)
            Case 0
                Messenger.OptRoutSaveAs.IsChecked = True
            Case Is < 0
                If Admin = 0 Then
                    Messenger.OptRoutSaveAs.IsChecked = True
                Else
                    Messenger.OptRoutSave.IsChecked = True
                End If
            Case Is > 0
                Messenger.OptRoutSave.IsChecked = True
        End Select
        CallMessage(1, 3, 9, "Save Routine", "")
        If MsgCode = 1 Then Return 0
        WorkString = Trim(Messenger.BoxRoutName.Text)
        If Messenger.OptRoutSave.IsChecked = True Then
            ' The name is compared with the current title as plain text.
            ' A changed name turns the save into "save as".
            If WorkString <> BoxRoutine.Text Then
                Msg = "Going to save as a new Routine, named" & vbNewLine & vbNewLine & WorkString
                CallMessage(2, 3, 2, "Save Routine", "")
                If MsgCode = 1 Then Return 0
                Messenger.OptRoutSaveAs.IsChecked = True
            End If
        End If
        RoutFinish()
        If BoxRoutine.Tag.ToString <> "" Then
            RowCompare = CInt(BoxRoutine.Tag.ToString)
        Else
            RowCompare = 0
        End If
        Select Case HexMode
            Case -1
                CtrlString = "SquCust"
            Case Else
                CtrlString = "HexCust"
        End Select
        If Messenger.OptRoutSave.IsChecked = True Then
            If RowCompare = 0 Or CtrlString = "" Then ErrFlag = True
            If CtrlString <> "SquCust" And CtrlString <> "HexCust" Then ErrFlag = True
            If ErrFlag Then
                Msg = "Cannot save this routine originally. Please try again and select 'Save as new'"
                CallMessage(1, 2, 2, "Save Routine", "")
                Return 0
            End If
            If RowCompare > 0 Or Admin > 0 Then
                Msg = "Going to overwrite routine" & vbNewLine & vbNewLine & WorkString & vbNewLine & vbNewLine & "Proceed?"
                CallMessage(2, 12, 3, "Save Routine", "")
                If MsgCode = 3 Then Return 0
            End If
        Else
            Add = True
        End If
        ' Only entries from index 1 to Count-3 are encoded, so the first entry and the last two
        ' are left out. Each tag gets a one-letter prefix chosen by its length: a 49-character tag
        ' without "W" as its fourth character becomes "L" plus the tag.
        For RowNum = 1 To LstRoutine.Items.Count - 3
            RowTag = DirectCast(LstRoutine.Items(RowNum), ListItem).ListItemTag
            If Len(RowTag) < 36 Or Mid(RowTag, 4, 1) = "W" Then
                If CPMode Then
                    StringBuild = "T" & RowTag
                Else
                    StringBuild = "M" & RowTag
                End If
            ElseIf Len(RowTag) = 49 Then
                StringBuild = "L" & RowTag
            Else
                StringBuild = "Z" & RowTag
            End If
            CustString = CustString & StringBuild
        Next
        ' An admin saving over a negative ID updates that Modules row directly and returns. This
        ' table takes the name in column 1 and the sequence in column 4, while the rows from
        ' GetQuery below take the sequence in column 1 and the name in column 2.
        If Admin > 0 And RowCompare < 0 Then
            Modstring = "SELECT * FROM Modules WHERE ModID = " & RowCompare & ";"
            Ad = New OleDbDataAdapter(Modstring, Connection)
            Ad.Fill(Ds, "Mods")
            Cmd = New OleDbCommandBuilder(Ad)
            Ds.Tables("Mods").Rows(0).Item(1) = WorkString
            Ds.Tables("Mods").Rows(0).Item(2) = DirectCast(Messenger.ComSetProg.Items(Messenger.ComSetProg.SelectedIndex), ListItem).ListItemID
            Ds.Tables("Mods").Rows(0).Item(3) = DirectCast(Messenger.ComSetType.Items(Messenger.ComSetType.SelectedIndex), ListItem).ListItemID
            Ds.Tables("Mods").Rows(0).Item(4) = CustString
            Ad.Update(Ds, "Mods")
            SaveFlag(False)
            Return True
        End If
        ' Sorting by ModID lets the insert loop below find the first gap in the IDs in a single
        ' pass.
        SQL = Routines.GetQuery(CtrlString) & "ORDER BY ModID ASC;"
        Ad = New OleDbDataAdapter(SQL, Connection)
        Ad.Fill(Ds, "Mods")
        Cmd = New OleDbCommandBuilder(Ad)
        ' The empty-name check runs only after the table is loaded, so any rename prompt and the
        ' encoding have already happened.
        If Trim(WorkString) = "" Then
            Msg = "Please enter a name for this routine and try again."
            CallMessage(1, 2, 2, "Save Routine", "")
            Return 0
        End If
        If Add Then
            RowCompare = 0
            ' RowPrev starts at 0. For IDs 1, 2 and 4, the step from 2 to 4 is larger than 1, so
            ' RowCompare becomes 3. For IDs 1, 2 and 3 there is no gap, so the count plus one
            ' gives 4. Only rows with a positive ID are checked for a duplicate name.
            For RowNum = 0 To Ds.Tables("Mods").Rows.Count - 1
                RowNext = CInt(Ds.Tables("Mods").Rows(RowNum).Item(0))
                If RowNext - RowPrev > 1 And RowCompare = 0 Then RowCompare = RowPrev + 1
                RowPrev = RowNext
                If WorkString = Ds.Tables("Mods").Rows(RowNum).Item(2).ToString And CInt(Ds.Tables("Mods").Rows(RowNum).Item(0)) > 0 Then
                    Msg = "A routine named '" & WorkString & "' already exists."
                    Msg = Msg & vbNewLine & vbNewLine & "Please save under another name."
                    CallMessage(1, 2, 2, "Save Routine", "")
                    Return 0
                End If
            Next
            If RowCompare = 0 Then
                RowCompare = Ds.Tables("Mods").Rows.Count + 1
            End If
            ' From here on, a failing statement jumps to CleanUp instead of being skipped.
            On Error GoTo CleanUp
            Dim myRow As DataRow
            myRow = Ds.Tables("Mods").NewRow
            myRow(0) = RowCompare
            myRow(1) = CustString
            myRow(2) = WorkString
            myRow(3) = DirectCast(Messenger.ComSetProg.Items(Messenger.ComSetProg.SelectedIndex), ListItem).ListItemID
            myRow(4) = DirectCast(Messenger.ComSetType.Items(Messenger.ComSetType.SelectedIndex), ListItem).ListItemID
            Ds.Tables("Mods").Rows.Add(myRow)
            Ad.Update(Ds, "Mods")
            ' The new row now carries RowCompare, so the update steps below write to that same row
            ' again and select it in the editor list.
            BoxRoutine.Tag = RowCompare
        End If
        ' A plain save can reach a negative ID here only as a non-admin, because the admin case
        ' has already returned.
        If Add = 0 Then
            If RowCompare < 0 Then
                Msg = "Cannot save Sample routine. You can save it as a new Custom routine."
                CallMessage(1, 2, 2, "Save Routine", "")
                Return 0
            End If
        End If
        ' If the user confirms (MsgCode 4), the target switches to the other row with the same
        ' name, and that row is the one overwritten. In the Add path only rows with an ID of zero
        ' or below can still match, because positive duplicates were refused earlier.
        For RowNum = 0 To Ds.Tables("Mods").Rows.Count - 1
            RowNext = CInt(Ds.Tables("Mods").Rows(RowNum).Item(0))
            If RowNext <> RowCompare Then
                If WorkString = Ds.Tables("Mods").Rows(RowNum).Item(2).ToString Then
                    Msg = "Another routine named '" & WorkString & "' already exists."
                    Msg = Msg & vbNewLine & vbNewLine & "Do you want to overwrite this routine?"
                    CallMessage(2, 12, 3, "Save Routine", "")
                    If MsgCode = 4 Then
                        RowCompare = RowNext
                    End If
                End If
            End If
        Next
        On Error GoTo CleanUp
        ' Select returns every row whose ModID matches, and only the first one is written.
        RowList = Ds.Tables("Mods").Select("ModID = " & RowCompare)
        RowList(0).Item(1) = CustString

        RowList(0).Item(2) = WorkString

        RowList(0).Item(3) = DirectCast(Messenger.ComSetProg.Items(Messenger.ComSetProg.SelectedIndex), ListItem).ListItemID
        RowList(0).Item(4) = DirectCast(Messenger.ComSetType.Items(Messenger.ComSetType.SelectedIndex), ListItem).ListItemID
        Ad.Update(Ds, "Mods")
        SaveFlag(False)
        BoxRoutine.Text = WorkString
        ' Immune is raised only while the square or hex option is set. UpdateSelection then
        ' refreshes the editor list, and the loop selects the entry whose ID equals the saved
        ' ModID.
        Immune = True
        If HexMode = -1 Then
            Routines.OptSelectSquare.IsChecked = True
        Else
            Routines.OptSelectHex.IsChecked = True
        End If
        Immune = False
        Routines.UpdateSelection()
        For RowNum = 0 To Routines.LstRout.Items.Count - 1
            If DirectCast(Routines.LstRout.Items(RowNum), ListItem).ListItemID = RowCompare Then
                Routines.LstRout.SelectedIndex = RowNum
            End If
        Next
        Return True
' This is reached only through the error handler. The function then ends with no Return, so it
' yields False.
CleanUp:
        Msg = "Error saving routine. Please check result."
        CallMessage(3, 2, 2, "Save Routine", "")

    End Function
    ''' <summary>
    ''' The action is the part of the button name from character 6 on, so "BtModInsert" gives
    ''' "Insert". Load and Append lead to the same action.
    ''' </summary>
    Private Sub ModButtons(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim ModID As Integer, I As Integer, RetVal As Boolean, ChatText As String = ""

        On Error Resume Next
        Dim mnuName As String
        Dim mnuButton As Button
        mnuButton = DirectCast(sender, Button)
        mnuName = mnuButton.Name
        If (Mid(mnuName, 6) = "Close") Then
            GrdModules.Visibility = Windows.Visibility.Hidden
            Exit Sub
        End If
        If HexMode <> -1 Then Exit Sub 'not available in Hex mode yet
        ' A LightGray background, set by SetModItems, is treated as a disabled button.
        If mnuButton.Background Is Brushes.LightGray Then Exit Sub
        If (Not ReadyToQuit() Or BlockedInMode("ModOpen")) Then Exit Sub
        ' In chat mode the preview is sent, not applied. The message is the user name padded to 15
        ' characters, the ModID as three digits, every preview tag prefixed with "M", and then
        ' "XYZ", with LLA or LLI in front.
        If Chat = 2 Then
            ModID = ChatGetLInd()
            For I = 0 To LstModPreview.Items.Count - 1
                ChatText = ChatText & "M" & DirectCast(LstModPreview.Items(I), ListItem).ListItemTag
            Next
            ChatText = UserName.PadRight(15) & Format(ModID, "000") & ChatText & "XYZ"
            Select Case Mid(mnuName, 6)
                Case "Load", "Append"
                    ChatSend("LLA" & ChatText)
                Case "Insert"
                    ChatSend("LLI" & ChatText)
            End Select
            Exit Sub
        End If
        Select Case Mid(mnuName, 6)
            Case "Load", "Append"
                RetVal = AppMod(1)
            Case "Insert"
                RetVal = AppMod(2)
        End Select
        ' The panel is hidden only when AppMod reports success.
        If RetVal Then GrdModules.Visibility = Windows.Visibility.Hidden
    End Sub
    ''' <summary>
    ''' Setting IsChecked in code raises the check-box events again. IsLoad makes those nested calls
    ''' exit until all five boxes are set.
    ''' </summary>
    Private Sub ModChecks(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' when the general box is checked, all the other boxes are unchecked.
        ' When it is unchecked and no other box is left checked, all the others are checked
        Dim IsVal As Nullable(Of Boolean)
        On Error Resume Next
        If IsLoad Then Exit Sub
        IsLoad = True
        IsVal = ChkModGen.IsChecked
        If IsVal = True Then
            ChkModOp.IsChecked = False
            ChkModUp.IsChecked = False
            ChkModZero.IsChecked = False
            ChkModConv.IsChecked = False
            ChkModOut.IsChecked = False
        Else
            IsVal = ChkModOp.IsChecked = False And ChkModUp.IsChecked = False And ChkModZero.IsChecked = False And ChkModConv.IsChecked = False And ChkModOut.IsChecked = False
            If IsVal = True Then
                ChkModOp.IsChecked = True
                ChkModUp.IsChecked = True
                ChkModZero.IsChecked = True
                ChkModConv.IsChecked = True
                ChkModOut.IsChecked = True
            End If
        End If
        IsLoad = False
        ' ModLoad runs once, after IsLoad has been cleared, so it sees the final state of the
        ' boxes.
        ModLoad(0)

    End Sub
    Private Sub ModSelection(sender As System.Object, e As System.Windows.RoutedEventArgs)
        On Error Resume Next
        If IsLoad Then Exit Sub
        ModLoad(0)

    End Sub
    ''' <summary>
    ''' Opening is refused with a beep while Exec is positive or when the selected entry lies past
    ''' Count-2.
    ''' </summary>
    Private Sub ModOpen()
        Dim I As Integer
        On Error Resume Next
        If IsLoad Then Exit Sub
        I = LstRoutine.SelectedIndex
        If Exec > 0 Or I > LstRoutine.Items.Count - 2 Then
            VBeep(5)
            Exit Sub
        End If
        ' When nothing is selected, entry Count-2 is chosen. IsLoad and ChatBlock are raised while
        ' this happens, so the selection change neither reloads the modules nor is handled by chat
        ' code that checks ChatBlock.
        If I = -1 And LstRoutine.Items.Count > 2 Then
            IsLoad = True
            ChatBlock = True
            RoutFinish()
            LstRoutine.SelectedIndex = LstRoutine.Items.Count - 2
            ChatBlock = False
            IsLoad = False
        End If
        ModLoad(0)

        GrdModules.Visibility = Windows.Visibility.Visible
        ' The list position the panel was opened for is kept as text in the grid tag.
        GrdModules.Tag = CStr(LstRoutine.SelectedIndex)


    End Sub
    ''' <summary>
    ''' Empties the preview, the module list and the app list, and hides the app controls. IsLoad is
    ''' held while this runs, so the cleared lists do not start ModLoad.
    ''' </summary>
    Private Sub SetModItems()
        On Error Resume Next
        IsLoad = True
        LstModPreview.Tag = ""
        LstModPreview.Items.Clear()
        ModList.Clear()
        AppList.Items.Clear()
        AppList.Tag = ""
        GrdApp.Visibility = Windows.Visibility.Hidden
        LbAppCall.Visibility = Windows.Visibility.Hidden
        ' button turn to grey
        BtModAppend.Background = Brushes.LightGray
        ' Both buttons stay grey, and ModButtons ignores them, until other code gives them a
        ' different background.
        BtModInsert.Background = Brushes.LightGray
        ChkModSwap.IsChecked = False
        LstModPreview.Tag = ""
        IsLoad = False
    End Sub

End Class
