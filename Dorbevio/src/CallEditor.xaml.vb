' Edits custom calls and their per-formation animations in the Calls and Moves tables. Each table
' is read and written through an OleDb data adapter on the shared Connection, with a command
' builder generating the update commands. Picking a custom call loads its fields and the step
' string stored at the front of its Definition. Test runs the main window's routine;
' TestFormations then turns the string TestCall left in BtTest.Tag into one candidate animation
' per formation and arrangement in LstForms, and SaveMoves splices those into Moves rows keyed
' CallID × 1000 + FormID. A separate fractionalize mode cuts a single call at chosen beats per
' dancer and saves the result through BtSaveFraction. State passes through module-level variables
' and button Tags: Msg and MsgCode carry Main.CallMessage text and replies, IsLoad suppresses
' handlers during programmatic changes, and IsCustom tells the animation code which mode runs.
Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Code-behind for the editor window whose XAML controls (LstCustom, LstApplied, LstForms, the Txt
''' fields, GrdFraction and its labels) are used throughout; closing only hides it, so its fields
''' and lists survive between showings.
''' </summary>
Public Class CallEditorWindow
    ''' <summary>
    ''' Taken from Application.Current.MainWindow when the window's fields initialise; every Main.*
    ''' call in this class goes through this one reference.
    ''' </summary>
    Dim Main As MainWindow = Windows.Application.Current.MainWindow
    ''' <summary>
    ''' Design size before scaling: ShowCallEditor multiplies both by Scale, and SizeChanged divides
    ''' the live height by WinHeight to scale the font, so at a height of 675 the font becomes 11 ×
    ''' 675 / 450 = 16.5.
    ''' </summary>
    Dim WinHeight As Integer = 450
    Dim WinWidth As Integer = 640
    ''' <summary>
    ''' Width-to-height ratio captured at show time (640 / 450 ≈ 1.42, since both sides get the same
    ''' Scale); SizeChanged uses it to force the height from the width.
    ''' </summary>
    Dim WinRatio As Double
    ''' <summary>
    ''' Holds the last value given to ShowGen. SetButtons re-applies it, and TestCall and
    ''' TestFormations read it: any value above 0 makes TestFormations try six arrangements per
    ''' formation instead of one.
    ''' </summary>
    Dim CallGender As Integer
    ''' <summary>
    ''' Indexes 1 to 4 hold the closing zip macro per dancer, filled by Fractionalize through GetZip
    ''' and read by SetFractions on its AddZips pass; an entry that a run does not overwrite keeps
    ''' its earlier string.
    ''' </summary>
    Dim ZipMacro(4) As String

    Private Sub CallEditor_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        On Error Resume Next

        ' ShowCallEditor returns at once when this is True, so its sizing and placement only take
        ' effect before the first Loaded event.
        EditorLoaded = True
        ' The fractionalize panel starts hidden; only FractionOnOff(1) shows it.
        GrdFraction.Visibility = System.Windows.Visibility.Hidden

    End Sub

    ''' <summary>
    ''' Sizes the window from Scale, records the aspect ratio, places it beside the main window and
    ''' refills the lists through LoadCalls.
    ''' </summary>
    Public Sub ShowCallEditor()

        On Error Resume Next
        If EditorLoaded Then Exit Sub

        Me.Height = Scale * WinHeight
        Me.Width = Scale * WinWidth
        WinRatio = Me.Width / Me.Height
        ' Placed to the right of the main window's routine list and floor grid with a 20-pixel
        ' gap, and 60 pixels below the main window's top.
        Left = Main.Left + Main.GrdRoutList.ActualWidth + Main.GrdFloor.ActualWidth + 20
        Top = Main.Top + 60
        Me.Visibility = Visibility.Visible
        LoadCalls()

    End Sub

    ''' <summary>
    ''' Closing is turned into hiding: the custom mode is cleared and the fraction panel switched
    ''' off, and the close is cancelled unless the application is shutting down, so the same
    ''' instance can be shown again.
    ''' </summary>
    Private Sub CallEditor_Closing(sender As System.Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing

        On Error Resume Next

        Me.Hide()
        IsCustom = 0
        FractionOnOff(0)
        ' Without this cancel the window would be destroyed, and Main would have no editor
        ' instance to reuse.
        If Not ShutDown Then e.Cancel = True

    End Sub

    Private Sub CallEditor_SizeChanged(sender As System.Object, e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged

        On Error Resume Next

        ' Setting Height raises SizeChanged again, but on that pass Height already equals Width /
        ' WinRatio, so the assignment settles instead of looping.
        Me.Height = Me.Width / WinRatio
        ' Font size follows the height: a window at half the design height (225) gets 5.5.
        Me.FontSize = 11 * Me.Height / WinHeight

    End Sub

    Private Sub ImgClose_MouseDown(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles ImgClose.MouseDown

        On Error Resume Next

        Me.Hide()

    End Sub

    Private Sub BtPlay_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles BtPlay.Click

        On Error Resume Next
        PlayClicked()

    End Sub

    ''' <summary>
    ''' Plays one stored animation: the selected LstApplied item supplies the move ID and a
    ''' four-character arrangement code, the Moves row for that ID is read, and the one segment of
    ''' its Move string that starts with "X" plus that code is cut out and handed to RunAnimation
    ''' with the row's three-character prefix in front.
    ''' </summary>
    Private Sub PlayClicked()

        Dim Act As String = ""
        Dim ActStr As String = ""
        Dim MvStr As String = ""
        Dim i As Integer
        Dim SqlStr As String = ""
        Dim MvID As Integer
        Dim MoveData As DataSet
        Dim MoveAdapter As OleDb.OleDbDataAdapter
        MoveData = New DataSet()

        On Error Resume Next
        i = LstApplied.SelectedIndex
        If i = -1 Then Exit Sub
        ' The ID packs call and formation as CallID × 1000 + FormID, which RunAnimation splits
        ' again; the item's tag is the arrangement code matched below.
        MvID = CType(LstApplied.Items(i), ListItem).ListItemID
        Act = CType(LstApplied.Items(i), ListItem).ListItemTag

        ' MvID is an Integer taken from the list item, so it is concatenated into the SQL as a
        ' number.
        SqlStr = "SELECT MvID, Move from Moves WHERE MvID = " & MvID & ";"
        MoveAdapter = New OleDb.OleDbDataAdapter(SqlStr, Connection)
        MoveAdapter.Fill(MoveData, "Move")
        If MoveData.Tables("Move").Rows.Count = 1 Then
            MvStr = MoveData.Tables("Move").Rows(0).Item(1).ToString
            ' A segment runs from an "X" followed by the code up to the next "X" or the end of the
            ' string. For "101X1000abcX2000def" and Act "2000", j = 12, no later "X" is found, and
            ' ActStr becomes "101" & "X2000def".
            For j As Integer = 1 To Len(MvStr)
                If Mid(MvStr, j, 1) = "X" And Mid(MvStr, j + 1, 4) = Act Then
                    For k As Integer = j + 1 To Len(MvStr)
                        If Mid(MvStr, k, 1) = "X" Then
                            ' With a following segment the cut stops just before its "X": for Act
                            ' "1000" in the same string, Mid(MvStr, 4, 8) gives "X1000abc".
                            ActStr = Mid(MvStr, 1, 3) & Mid(MvStr, j, k - j)
                            Exit For
                        ElseIf k = Len(MvStr) Then
                            ActStr = Mid(MvStr, 1, 3) & Mid(MvStr, j, k - j + 1)
                            Exit For
                        End If
                    Next
                    Exit For
                End If
            Next
        End If
        ' If no segment matched, ActStr stays empty and RunAnimation still runs with an empty
        ' code; IsCustom 0 marks plain playback, unlike the 13 used for candidates.
        IsCustom = 0

        RunAnimation(MvID, ActStr)

    End Sub

    ''' <summary>
    ''' Switches to edit mode for the selected custom call; BtSaveCall_Click later passes the stored
    ''' ID to SaveCall, which treats a value above 0 as an update.
    ''' </summary>
    Private Sub BtEdit_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles BtEdit.Click

        On Error Resume Next
        If LstCustom.SelectedIndex = -1 Then
            Msg = "Please select a Call in the list."
            Main.CallMessage(1, 2, 2, "CallEditor", "")
            Exit Sub
        End If

        SetButtons(2)
        ' Must come after SetButtons, which clears BtSaveCall.Tag; in the other order the save
        ' button would see an empty tag and do nothing.
        BtSaveCall.Tag = CStr(CType(LstCustom.Items(LstCustom.SelectedIndex), ListItem).ListItemID)

    End Sub

    ''' <summary>
    ''' Deletes one of three things, decided by the selections: one animation segment (LstApplied
    ''' item), every animation of the selected custom call (LstApplied item plus ChkDeleteAll), or
    ''' the custom call itself with all its Moves rows (only LstCustom selected).
    ''' </summary>
    Private Sub BTDelete_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles BTDelete.Click

        Dim i, j As Integer
        Dim MvStr, SqlStr, Act As String
        Dim CallID As Integer
        Dim DelModeX As Boolean = False
        Dim Cb As OleDb.OleDbCommandBuilder
        Dim MoveAdapter As OleDb.OleDbDataAdapter
        Dim MoveData As DataSet
        Dim SingleCall As Boolean = False

        ' The handler at L0 resumes at the statement after any failing one, so an error skips that
        ' step and the delete carries on.
        On Error GoTo L0
        i = LstApplied.SelectedIndex
        j = LstCustom.SelectedIndex
        Msg = ""
        'DelModeX: Delete single call animation one or all
        If i > -1 Then
            ' With the box checked, the target is the call selected in LstCustom (index j), not
            ' the animation at i; the Moves rows are then selected by CallID.
            If ChkDeleteAll.IsChecked Then
                Msg = "Delete ALL ANIMATIONS for"
                Msg &= vbCrLf & vbCrLf & CType(LstCustom.Items(j), ListItem).ListItemNme & "?"
                DelModeX = True
            Else
                Msg = "Delete ANIMATION"
                Msg &= vbCrLf & vbCrLf & CType(LstApplied.Items(i), ListItem).ListItemNme & "?"
            End If
        ElseIf j > -1 Then
            'Delete Custom Call
            Msg = "Delete CUSTOM CALL"
            Msg &= vbCrLf & vbCrLf & CType(LstCustom.Items(j), ListItem).ListItemNme & "?"
            Msg &= vbCrLf & vbCrLf & "WARNING: Saved routines containing this call will no longer be functional!"
            SingleCall = True

        End If
        ' Neither list has a selection, so there is nothing to confirm.
        If Msg = "" Then
            Msg = "Nothing selected."
            Main.CallMessage(1, 2, 2, "CallEditor", "")
            Exit Sub
        End If

        ' In most confirmations in this class a MsgCode of 3 after Main.CallMessage is the refusal
        ' that aborts.
        Main.CallMessage(2, 12, 3, "CallEditor", "")
        If MsgCode = 3 Then Exit Sub

        ' Deleting a whole call asks twice, since its Moves rows go as well.
        If SingleCall Then
            Msg = "Going to delete " & CType(LstCustom.Items(j), ListItem).ListItemNme & " and all its Animations!"
            Msg &= vbCrLf & vbCrLf & "Proceed?"
            Main.CallMessage(2, 12, 3, "CallEditor", "")
            If MsgCode = 3 Then Exit Sub
        End If

        MvStr = ""
        Act = ""

        MoveData = New DataSet()

        'Extra rows for deleting all animations of a single call
        Select Case True
            ' Select Case True takes the first true case; SingleCall and DelModeX are set in
            ' separate branches above, so at most one is True. Both fetch every Moves row of the
            ' call, the else case only the single row of the chosen animation.
            Case SingleCall
                CallID = CType(LstCustom.Items(j), ListItem).ListItemID
                SqlStr = "SELECT * FROM Moves WHERE CallID = " & CallID & ";"
            Case DelModeX
                CallID = CType(LstCustom.Items(j), ListItem).ListItemID
                SqlStr = "SELECT * FROM Moves WHERE CallID = " & CallID & ";"
            Case Else
                Dim k As Integer = CType(LstApplied.Items(i), ListItem).ListItemID
                SqlStr = "SELECT * FROM Moves WHERE MvID = " & k & ";"
        End Select

        MoveAdapter = New OleDb.OleDbDataAdapter(SqlStr, Connection)
        MoveAdapter.Fill(MoveData, "Moves")
        Select Case True
            Case SingleCall
                'Delete all rows for CallID
                Dim MvRows As Integer = MoveData.Tables("Moves").Rows.Count - 1
                ' Every fetched row is marked deleted; the command builder created next turns
                ' those marks into DELETE commands when Update runs.
                For a As Integer = 0 To MvRows
                    MoveData.Tables("Moves").Rows(a).Delete()
                Next
                ' The builder must be created on the same adapter whose Update is called, and
                ' before it, for the generated DELETE to exist.
                Cb = New OleDb.OleDbCommandBuilder(MoveAdapter)
                MoveAdapter.Update(MoveData, "Moves")
                'Now delete the call
                SqlStr = "SELECT * from Calls WHERE CallID = " & CallID & ";"
                MoveData = New DataSet()
                MoveAdapter = New OleDb.OleDbDataAdapter(SqlStr, Connection)
                MoveAdapter.Fill(MoveData, "Call")
                ' A fresh dataset and adapter are used for the Calls table; Rows(0) is the single
                ' row with this CallID.
                MoveData.Tables("Call").Rows(0).Delete()
                Cb = New OleDb.OleDbCommandBuilder(MoveAdapter)
                ' Quoting lets the generated delete use column names such as Short and Name.
                Cb.QuotePrefix = "["
                Cb.QuoteSuffix = "]"
                MoveAdapter.Update(MoveData, "Call")
                ' Called after the Calls table changes, as SaveCall also does; LoadCalls then
                ' rebuilds this window's lists.
                Main.LoadCallArray()
                LoadCalls()
            Case Else
                'One or more moves from a single call
                Dim MvRows As Integer = MoveData.Tables("Moves").Rows.Count - 1
                ' For DelModeX MvStr is left empty, so the length test below deletes every row;
                ' otherwise each row loses just the segment whose code matches the selected
                ' animation.
                For a As Integer = 0 To MvRows
                    Select Case True
                        Case DelModeX
                            'Delete all rows for CallID
                            MvStr = ""
                        Case Else
                            'Delete one move from a CallID
                            MvStr = MoveData.Tables("Moves").Rows(a).Item(3).ToString
                            Act = CType(LstApplied.Items(i), ListItem).ListItemTag
                            ' Same segment search as PlayClicked, but the segment is removed
                            ' instead of extracted.
                            For m As Integer = 1 To Len(MvStr)
                                If Mid(MvStr, m, 1) = "X" And Mid(MvStr, m + 1, 4) = Act Then
                                    For k As Integer = m + 1 To Len(MvStr)
                                        If Mid(MvStr, k, 1) = "X" Then
                                            ' A middle segment is removed by joining the text
                                            ' before its "X" to the text from the next "X":
                                            ' "101X1000abcX2000def" without "1000" becomes
                                            ' "101X2000def".
                                            MvStr = Mid(MvStr, 1, m - 1) & Mid(MvStr, k)
                                            Exit For
                                        ElseIf k = Len(MvStr) Then
                                            ' The last segment is cut off at its "X": removing
                                            ' "2000" from the string above leaves "101X1000abc".
                                            MvStr = Mid(MvStr, 1, m - 1)
                                            Exit For
                                        End If
                                    Next k
                                    Exit For
                                End If
                            Next m
                    End Select

                    'If move is the only action, remove it from Moves
                    If Len(MvStr) < 5 Then
                        ' Fewer than 5 characters means only the three-character prefix is left
                        ' (removing "1000" from "101X1000abc" leaves "101"), so the whole row goes
                        ' instead of storing an empty move.
                        MoveData.Tables("Moves").Rows(a).Delete()
                    Else
                        MoveData.Tables("Moves").Rows(a).Item(3) = MvStr
                    End If
                Next a
                Cb = New OleDb.OleDbCommandBuilder(MoveAdapter)
                MoveAdapter.Update(MoveData, "Moves")
                ' Clearing and restoring the selection makes LstCustom_SelectionChanged run again
                ' for the same call, reloading its fields after the change.
                LstCustom.SelectedIndex = -1
                LstCustom.SelectedIndex = j
        End Select

        Exit Sub

L0:
        Resume Next

    End Sub

    ''' <summary>
    ''' Saves the Call fields after confirmation; the tag is empty unless New ("0", insert) or Edit
    ''' (a CallID, update) set it after SetButtons cleared it.
    ''' </summary>
    Private Sub BtSaveCall_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles BtSaveCall.Click

        On Error Resume Next
        If Not BtSaveCall.Tag.ToString = "" Then
            Msg = "Save changes to" _
                & vbCrLf & vbCrLf & UCase(TxtName.Text) & "?"
            Main.CallMessage(2, 12, 3, "CallEditor", "")
            If MsgCode = 3 Then Exit Sub
            SaveCall(CInt(BtSaveCall.Tag.ToString))
        End If

    End Sub

    ''' <summary>
    ''' New mode: SetButtons(1) empties and unlocks the fields, and the "0" tag makes SaveCall
    ''' insert a row with a generated ID.
    ''' </summary>
    Private Sub BtNew_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles BtNew.Click

        On Error Resume Next
        SetButtons(1)
        BtSaveCall.Tag = "0"

    End Sub

    Private Sub BtRefresh_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles BtRefresh.Click

        On Error Resume Next
        ' An enabled save button is the sign of unsaved entries, so only then is a confirmation
        ' asked for.
        If BtSaveCall.IsEnabled Or BtSaveAnim.IsEnabled Then
            Msg = "Cancel all entries and reload Call List?"
            Main.CallMessage(2, 12, 3, "CallEditor", "")
            If MsgCode = 3 Then Exit Sub
        End If
        LoadCalls()

    End Sub

    ''' <summary>
    ''' Starts the animation workflow for the selected custom call: mode 3 enables Test, and
    ''' BtSaveAnim.Tag is given the call ID after SetButtons cleared it.
    ''' </summary>
    Private Sub BtStart_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles BtStart.Click

        On Error Resume Next
        If LstCustom.SelectedIndex = -1 Then
            Msg = "Please select a Custom Call in the list."
            Main.CallMessage(1, 2, 2, "CallEditor", "")
            Exit Sub
        End If

        SetButtons(3)
        BtSaveAnim.Tag = CStr(CType(LstCustom.Items(LstCustom.SelectedIndex), ListItem).ListItemID)

    End Sub

    Private Sub BtTest_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles BtTest.Click

        On Error Resume Next
        TestCall()

    End Sub

    ''' <summary>
    ''' Drops one candidate animation from LstForms before saving. Indexes 0 and 1 are the title and
    ''' blank rows TestFormations adds, so anything below 2 is ignored.
    ''' </summary>
    Private Sub BtRemove_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles BtRemove.Click

        Dim SelForm As Integer

        On Error Resume Next
        SelForm = LstForms.SelectedIndex
        If SelForm < 2 Then Exit Sub

        Msg = "Remove " _
            & vbCrLf & vbCrLf & UCase(CType(LstCustom.Items(LstCustom.SelectedIndex), ListItem).ListItemNme)
        Msg += " from " _
            & vbCrLf & CType(LstForms.Items(LstForms.SelectedIndex), ListItem).ListItemNme & "?"
        Main.CallMessage(2, 12, 4, "CallEditor", "")
        If MsgCode = 3 Then Exit Sub
        ' After removal the next candidate moves into SelForm, and selecting that index lets the
        ' user remove several in a row.
        LstForms.Items.RemoveAt(SelForm)
        If LstForms.Items.Count > SelForm - 1 Then
            LstForms.SelectedIndex = SelForm
        End If

    End Sub

    Private Sub BtRun_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles BtRun.Click

        On Error Resume Next

        RunClicked()

    End Sub

    ''' <summary>
    ''' Previews the selected candidate: its ID is CallID × 1000 + FormID and its tag the compiled
    ''' macro from TestFormations; header rows below index 2 are skipped.
    ''' </summary>
    Private Sub RunClicked()

        Dim MvID As Integer

        On Error Resume Next
        MvID = LstForms.SelectedIndex
        If MvID < 2 Then Exit Sub
        MvID = CType(LstForms.Items(LstForms.SelectedIndex), ListItem).ListItemID
        ' 13 marks a candidate preview, as opposed to 0 for a stored animation in PlayClicked;
        ' RunAnimation resets IsCustom to 0 afterwards.
        IsCustom = 13
        RunAnimation(MvID, CType(LstForms.Items(LstForms.SelectedIndex), ListItem).ListItemTag)

    End Sub

    ''' <summary>
    ''' Needs at least one candidate beyond the two header rows. BtStart.Tag still holds the
    ''' three-digit ID set when the call was selected, and a mismatch with the current LstCustom
    ''' selection means the candidates belong to another call, so it only beeps.
    ''' </summary>
    Private Sub BtSaveAnim_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles BtSaveAnim.Click

        On Error Resume Next

        If LstForms.Items.Count > 2 Then
            If CInt(BtStart.Tag.ToString) <> CType(LstCustom.Items(LstCustom.SelectedIndex), ListItem).ListItemID Then
                Main.VBeep(0)
                Exit Sub
            End If
            Msg = "Save listed Animations for " _
                & vbCrLf & vbCrLf & UCase(CType(LstCustom.Items(LstCustom.SelectedIndex), ListItem).ListItemNme) & "?"
            Main.CallMessage(2, 12, 4, "CallEditor", "")
            If MsgCode = 3 Then Exit Sub
            ' SaveMoves asks its own confirmation with the counts of replaced and added animations
            ' before writing.
            SaveMoves(CInt(BtStart.Tag.ToString))
        End If

    End Sub

    Private Sub BtCancel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles BtCancel.Click

        On Error Resume Next
        'BtCancel is no longer available in Edit mode. Saves will now happen directly.
        If BtSaveCall.IsEnabled Or BtSaveAnim.IsEnabled Then
            Msg = "Cancel all entries and reload Call List?"
            Main.CallMessage(2, 12, 3, "CallEditor", "")
            If MsgCode = 3 Then Exit Sub
        End If
        ' SaveMoves and TestFormations also call MakeBackup(1) before reloading or restoring.
        MakeBackup(1)
        LoadCalls()

    End Sub

    ''' <summary>
    ''' Sets the whole button panel for one mode. Everything is first disabled, greyed and has its
    ''' tag cleared, then mode 0 (browse), 1 (new), 2 (edit), 3 (test started) or 4 (candidates
    ''' found) enables its own buttons. Callers that store a tag must do so after this call.
    ''' </summary>
    Private Sub SetButtons(ByVal Mode As Integer)

        On Error Resume Next

        BtNew.IsEnabled = False
        BtNew.Background = Media.Brushes.LightGray
        BtPlay.IsEnabled = False
        BtPlay.Background = Media.Brushes.LightGray
        BtEdit.IsEnabled = False
        BtEdit.Background = Media.Brushes.LightGray
        BtSaveCall.IsEnabled = False
        BtSaveCall.Background = Media.Brushes.LightGray
        BtSaveCall.Tag = ""
        BTDelete.IsEnabled = False
        BTDelete.Background = Media.Brushes.LightGray
        BtRefresh.IsEnabled = False
        BtRefresh.Background = Media.Brushes.LightGray
        BtStart.IsEnabled = False
        BtStart.Background = Media.Brushes.LightGray
        BtTest.Tag = ""
        BtTest.IsEnabled = False
        BtTest.Background = Media.Brushes.LightGray
        BtRun.IsEnabled = False
        BtRun.Background = Media.Brushes.LightGray
        BtRemove.IsEnabled = False
        BtRemove.Background = Media.Brushes.LightGray
        BtSaveAnim.IsEnabled = False
        BtSaveAnim.Background = Media.Brushes.LightGray
        BtSaveAnim.Tag = ""
        BtCancel.IsEnabled = False
        BtCancel.Background = Media.Brushes.LightGray
        TxtShort.IsEnabled = False
        TxtName.IsEnabled = False
        TxtVoice.IsEnabled = False
        TxtBeats.IsEnabled = False
        TxtDefinition.IsEnabled = False
        ' ShowGen stores its argument in CallGender, so this re-applies the current value; mode 0
        ' then passes 9, which leaves CallGender at 9 until the next ShowGen.
        ShowGen(CallGender)
        Select Case Mode
            Case 0
                BtNew.IsEnabled = True
                BtNew.Background = Media.Brushes.PaleTurquoise
                BtPlay.IsEnabled = True
                BtPlay.Background = Media.Brushes.PaleTurquoise
                BtEdit.IsEnabled = True
                BtEdit.Background = Media.Brushes.PaleTurquoise
                BTDelete.IsEnabled = True
                BTDelete.Background = Media.Brushes.LightYellow
                BtRefresh.IsEnabled = True
                BtRefresh.Background = Media.Brushes.PaleTurquoise
                BtStart.IsEnabled = True
                BtStart.Background = Media.Brushes.PaleTurquoise
                ' LstCustom_SelectionChanged calls ShowGen with the call's stored Gen after
                ' SetButtons(0), replacing this 9.
                ShowGen(9)
            Case 1
                BtSaveCall.IsEnabled = True
                BtSaveCall.Background = Media.Brushes.PaleTurquoise
                BtRefresh.IsEnabled = True
                BtRefresh.Background = Media.Brushes.PaleTurquoise
                ' IsLoad is held True while the fields are emptied so the TextChanged handlers do
                ' not flag the empty fields as unsaved changes.
                IsLoad = True
                TxtShort.Text = ""
                TxtName.Text = ""
                TxtVoice.Text = ""
                TxtBeats.Text = ""
                TxtDefinition.Text = ""
                IsLoad = False
                TxtShort.IsEnabled = True
                TxtName.IsEnabled = True
                TxtVoice.IsEnabled = True
                TxtBeats.IsEnabled = True
                TxtDefinition.IsEnabled = True
            Case 2
                BtSaveCall.IsEnabled = True
                BtSaveCall.Background = Media.Brushes.PaleTurquoise
                BtRefresh.IsEnabled = True
                BtRefresh.Background = Media.Brushes.PaleTurquoise
                TxtShort.IsEnabled = True
                TxtName.IsEnabled = True
                TxtVoice.IsEnabled = True
                TxtBeats.IsEnabled = True
                TxtDefinition.IsEnabled = True
            ' Mode 3 comes from BtStart: only Start, Test, Cancel and Refresh are usable until
            ' TestFormations finds candidates.
            Case 3
                BtStart.IsEnabled = True
                BtStart.Background = Media.Brushes.PaleTurquoise
                BtTest.IsEnabled = True
                BtTest.Background = Media.Brushes.PaleTurquoise
                BtCancel.IsEnabled = True
                BtCancel.Background = Media.Brushes.PaleTurquoise
                BtRefresh.IsEnabled = True
                BtRefresh.Background = Media.Brushes.PaleTurquoise
            ' Mode 4 comes from TestFormations after it finds at least one candidate, enabling
            ' preview, removal and saving of the LstForms entries.
            Case 4
                BtTest.IsEnabled = True
                BtTest.Background = Media.Brushes.PaleTurquoise
                BtCancel.IsEnabled = True
                BtCancel.Background = Media.Brushes.PaleTurquoise
                BtRefresh.IsEnabled = True
                BtRefresh.Background = Media.Brushes.PaleTurquoise
                BtRun.IsEnabled = True
                BtRun.Background = Media.Brushes.PaleTurquoise
                BtRemove.IsEnabled = True
                BtRemove.Background = Media.Brushes.LightYellow
                BtSaveAnim.IsEnabled = True
                BtSaveAnim.Background = Media.Brushes.PaleTurquoise
                BtSaveAnim.Background = Media.Brushes.LightSalmon
        End Select

    End Sub

    ''' <summary>
    ''' This and the four handlers below mark the call as changed by enabling Save Call in
    ''' LightSalmon; changes made while IsLoad is True, as in LoadCalls, SetButtons and the
    ''' selection handler, are ignored.
    ''' </summary>
    Private Sub TxtShort_TextChanged(sender As System.Object, e As System.Windows.Controls.TextChangedEventArgs) Handles TxtShort.TextChanged

        On Error Resume Next
        If IsLoad Then Exit Sub
        BtSaveCall.IsEnabled = True
        BtSaveCall.Background = Media.Brushes.LightSalmon

    End Sub

    Private Sub TxtName_TextChanged(sender As System.Object, e As System.Windows.Controls.TextChangedEventArgs) Handles TxtName.TextChanged

        On Error Resume Next
        If IsLoad Then Exit Sub
        BtSaveCall.IsEnabled = True
        BtSaveCall.Background = Media.Brushes.LightSalmon

    End Sub

    Private Sub TxtVoice_TextChanged(sender As System.Object, e As System.Windows.Controls.TextChangedEventArgs) Handles TxtVoice.TextChanged

        On Error Resume Next
        If IsLoad Then Exit Sub
        BtSaveCall.IsEnabled = True
        BtSaveCall.Background = Media.Brushes.LightSalmon

    End Sub

    Private Sub TxtBeats_TextChanged(sender As System.Object, e As System.Windows.Controls.TextChangedEventArgs) Handles TxtBeats.TextChanged

        On Error Resume Next
        If IsLoad Then Exit Sub
        BtSaveCall.IsEnabled = True
        BtSaveCall.Background = Media.Brushes.LightSalmon

    End Sub

    Private Sub TxtDefinition_TextChanged(sender As System.Object, e As System.Windows.Controls.TextChangedEventArgs) Handles TxtDefinition.TextChanged

        On Error Resume Next
        If IsLoad Then Exit Sub
        BtSaveCall.IsEnabled = True
        BtSaveCall.Background = Media.Brushes.LightSalmon

    End Sub

    ''' <summary>
    ''' Loads the selected custom call into the fields. The Definition column is either "#" plus
    ''' free text or a step string starting with "%" followed by "#" and the text; the step string
    ''' goes to BtSaveAnim.Tag and is listed readably in TxtCalls.
    ''' </summary>
    Private Sub LstCustom_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles LstCustom.SelectionChanged

        Dim CallName As String = ""
        Dim CallID As Integer
        Dim Definition As String = ""
        Dim StepStr As String = ""
        Dim CallDataSet As DataSet
        Dim CallAdapter As OleDb.OleDbDataAdapter
        Dim k As Integer
        Dim SqlStr As String = ""
        CallDataSet = New DataSet()

        On Error GoTo L0
        ' Reloads from this window set IsLoad first, so list clearing does not trigger a database
        ' read per change.
        If IsLoad Then Exit Sub
        If LstCustom.SelectedIndex > -1 Then
            CallID = CType(LstCustom.Items(LstCustom.SelectedIndex), ListItem).ListItemID
            ' SetButtons(0) runs before the fields are filled, so the fields are then written
            ' under IsLoad and the save button stays disabled.
            Main.ExplSelectCall(CallID, True)
            SetButtons(0)
            ' The explicit column list makes Item(1) to Item(6) Short, Name, Definition, Beats,
            ' Gen and Spk in that order.
            SqlStr = "SELECT CallID, Short, Name, Definition, Beats, Gen, Spk FROM Calls WHERE CallID = " & CallID & ";"
            CallAdapter = New OleDb.OleDbDataAdapter(SqlStr, Connection)
            CallAdapter.Fill(CallDataSet, "Calls")
            IsLoad = True
            TxtCalls.Text = ""
            TxtShort.Text = ""
            TxtName.Text = ""
            TxtVoice.Text = ""
            TxtBeats.Text = ""
            TxtDefinition.Text = ""
            TxtShort.Text = CallDataSet.Tables("Calls").Rows(0).Item(1).ToString
            TxtName.Text = CallDataSet.Tables("Calls").Rows(0).Item(2).ToString
            Definition = CallDataSet.Tables("Calls").Rows(0).Item(3).ToString
            ' An empty Definition leaves both TxtDefinition and StepStr empty, so ShowCalls later
            ' returns at once.
            If Definition <> "" Then
                If Mid(Definition, 1, 1) = "#" Then
                    TxtDefinition.Text = Mid(Definition, 2)
                ElseIf Mid(Definition, 1, 1) = "%" Then
                    ' The loop assigns at every "#", so the last one wins: for "%s1#s2#note" the
                    ' text is "note" and StepStr is "%s1#s2". Combi steps start with "#", so the
                    ' split point has to be the last one.
                    For k = 1 To Len(Definition)
                        If Mid(Definition, k, 1) = "#" Then
                            TxtDefinition.Text = Mid(Definition, k + 1)
                            StepStr = Mid(Definition, 1, k - 1)
                        End If
                    Next
                End If
            End If
            ' CInt then CStr drops the leading zero SaveCall writes: a stored "08" shows as "8".
            TxtBeats.Text = CStr(CInt(CallDataSet.Tables("Calls").Rows(0).Item(4)))
            ShowGen(CInt(CallDataSet.Tables("Calls").Rows(0).Item(5)))
            TxtVoice.Text = CallDataSet.Tables("Calls").Rows(0).Item(6).ToString
            IsLoad = False
            ' Three-digit call ID read back with CInt by TestCall, SaveMoves, TestFormations and
            ' the fraction buttons; BtSaveAnim_Click compares it with the current selection.
            BtStart.Tag = Format(CallID, "000")
            ' Assigned after SetButtons(0) cleared the tag, so it holds this call's step string.
            BtSaveAnim.Tag = StepStr
            LstForms.Items.Clear()
            ShowCalls(StepStr)
        End If
        Exit Sub

L0:
        Resume Next

    End Sub

    ''' <summary>
    ''' Items whose name starts with two non-blank characters serve as non-playable headers;
    ''' double-clicking one clears the selection instead of playing, and only indented entries reach
    ''' PlayClicked.
    ''' </summary>
    Private Sub LstApplied_MouseDoubleClick(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles LstApplied.MouseDoubleClick

        Dim i As Integer

        On Error Resume Next

        If IsLoad Then Exit Sub
        i = LstApplied.SelectedIndex
        If Trim(Mid(CType(LstApplied.Items(i), ListItem).ListItemNme, 1, 2)) <> "" Then
            IsLoad = True
            LstApplied.SelectedIndex = -1
            IsLoad = False
            Exit Sub
        End If

        PlayClicked()

    End Sub

    ''' <summary>
    ''' Same header rule as the double-click handler; the selection is cleared under IsLoad so this
    ''' handler does not run again for the change it makes.
    ''' </summary>
    Private Sub LstApplied_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles LstApplied.SelectionChanged

        Dim i As Integer

        On Error Resume Next
        If IsLoad Then Exit Sub
        i = LstApplied.SelectedIndex
        If Trim(Mid(CType(LstApplied.Items(i), ListItem).ListItemNme, 1, 2)) <> "" Then
            IsLoad = True
            LstApplied.SelectedIndex = -1
            IsLoad = False
        End If

    End Sub

    ''' <summary>
    ''' Toggles LstApplied between 3 and 9 grid rows and shows the matching arrow image from the
    ''' main window; any span other than 3 collapses it.
    ''' </summary>
    Private Sub ImgExpApplied_MouseDown(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles ImgExpApplied.MouseDown

        On Error Resume Next
        Select Case Grid.GetRowSpan(LstApplied)
            Case 3
                Grid.SetRowSpan(LstApplied, 9)
                ImgExpApplied.Source = Main.ImgUp.Source
            Case Else
                Grid.SetRowSpan(LstApplied, 3)
                ImgExpApplied.Source = Main.ImgDown.Source
        End Select

    End Sub

    ''' <summary>
    ''' Same toggle for LstForms, between 4 and 9 rows.
    ''' </summary>
    Private Sub ImgExpForms_MouseDown(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles ImgExpForms.MouseDown

        On Error Resume Next
        Select Case Grid.GetRowSpan(LstForms)
            Case 4
                Grid.SetRowSpan(LstForms, 9)
                ImgExpForms.Source = Main.ImgUp.Source
            Case Else
                Grid.SetRowSpan(LstForms, 4)
                ImgExpForms.Source = Main.ImgDown.Source
        End Select

    End Sub

    ''' <summary>
    ''' Turns a step string into " - "-separated call names in TxtCalls. Records start with "%" (8
    ''' characters: "%", a four-character code whose last three chars are looked up by
    ''' Main.GetActNameFromCode, and a three-digit call number) or "#" (35 characters, first call at
    ''' offsets 1–3 and second at 22–24, as TestCall writes them).
    ''' </summary>
    Private Sub ShowCalls(ByVal calls As String)

        Dim CallList As String = ""
        Dim CallNum As Integer
        Dim Call1, Call2 As Integer
        Dim StepCode As String = ""

        On Error GoTo L0
        If calls = "" Then Exit Sub
        ' The loop advances 8 characters per step; a combi record adds 27 more to i inside the
        ' loop, giving 35. The upper bound Len − 7 keeps a full 8-character record in range.
        For i = 1 To Len(calls) - 7 Step 8
            CallList += " - "
            Select Case Mid(calls, i, 1)
                Case "#"
                    CallList += "Combi "
                    Call1 = CInt(Mid(calls, i + 1, 3))
                    ' Call numbers above 990 are looked up 10 lower in CallArray: 995 reads entry
                    ' 985.
                    If Call1 > 990 Then
                        Call1 -= 10
                    End If
                    Call2 = CInt(Mid(calls, i + 22, 3))
                    If Call2 > 990 Then
                        Call2 -= 10
                    End If
                    CallList += MainWindow.CallArray(Call1).FullName
                    If Call2 = 0 Then
                        CallList += MainWindow.CallArray(Call1).FullName
                    Else
                        CallList += MainWindow.CallArray(Call1).ShortName & "/"
                        CallList += MainWindow.CallArray(Call2).ShortName
                    End If
                    i += 27
                ' For "%s" records StepCode is characters 3–5, the last three of the
                ' four-character code TestCall stored after the "%".
                Case "%"
                    StepCode = Mid(calls, i + 2, 3)
                    CallList += Main.GetActNameFromCode(StepCode, 0, False) & " "
                    CallNum = CInt(Mid(calls, i + 5, 3))
                    If CallNum > 990 Then CallNum -= 10
                    CallList += MainWindow.CallArray(CallNum).FullName
            End Select
        Next
        ' Mid from 4 drops the " - " put before the first entry.
        TxtCalls.Text = Mid(CallList, 4)
        Exit Sub

L0:
        Resume Next

    End Sub

    Private Sub LstForms_MouseDoubleClick(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles LstForms.MouseDoubleClick

        Dim i As Integer

        On Error Resume Next
        If IsLoad Then Exit Sub
        i = LstForms.SelectedIndex
        If i < 2 Then
            IsLoad = True
            LstForms.SelectedIndex = -1
            IsLoad = False
            Exit Sub
        End If

        RunClicked()

    End Sub

    Private Sub LstForms_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles LstForms.SelectionChanged

        Dim i As Integer

        On Error Resume Next
        If IsLoad Then Exit Sub
        i = LstForms.SelectedIndex
        If i < 2 Then
            IsLoad = True
            LstForms.SelectedIndex = -1
            IsLoad = False
        End If

    End Sub

    ''' <summary>
    ''' Resets the window to browse mode: clears the backup list and custom mode, empties the lists
    ''' and fields under IsLoad, sets mode 0 and hides the formation display, then asks
    ''' Main.ExplLoadCalls to load calls.
    ''' </summary>
    Private Sub LoadCalls()

        On Error Resume Next
        ' LoadCalls empties Backup, so the next TestCall finds it empty and calls MakeBackup(0).
        Backup.Clear()
        IsCustom = 0

        IsLoad = True
        LstCustom.Items.Clear()
        LstApplied.Items.Clear()
        LstForms.Items.Clear()
        TxtShort.Text = ""
        TxtName.Text = ""
        TxtVoice.Text = ""
        TxtBeats.Text = ""
        TxtDefinition.Text = ""
        LstForms.Items.Clear()
        SetButtons(0)
        Main.WShowFrms(False, 0)
        IsLoad = False
        ' Called after IsLoad is back to False, so selection events raised while the lists fill
        ' are handled normally.
        Main.ExplLoadCalls(True)

    End Sub

    ''' <summary>
    ''' Shows the generic label for Gen 0 and 9, the gender label for 1 to 6, and neither for any
    ''' other value; the value is stored in CallGender whatever it is.
    ''' </summary>
    Private Sub ShowGen(ByVal Gen As Integer)

        'Gen 0: generic
        'Gen 1: male tandem
        'Gen 2: male
        'Gen 3: female tandem
        'Gen 4: female
        'Gen 5: male/female tandem
        'Gen 6: tandem

        On Error Resume Next

        CallGender = Gen
        Select Case Gen
            Case 0
                TxtGender.Visibility = System.Windows.Visibility.Hidden
                TxtGeneric.Visibility = Visibility.Visible
            Case 9
                TxtGender.Visibility = System.Windows.Visibility.Hidden
                TxtGeneric.Visibility = Visibility.Visible
            Case 1 To 6
                TxtGender.Visibility = Visibility.Visible
                TxtGeneric.Visibility = Visibility.Hidden
            Case Else
                TxtGender.Visibility = Visibility.Hidden
                TxtGeneric.Visibility = Visibility.Hidden
        End Select

    End Sub

    ''' <summary>
    ''' Validates the call fields, then inserts or updates a Calls row. CallID 0 inserts with a
    ''' generated ID, any other value updates that row. The whole table is read once so the same
    ''' pass can find the row to update, reject names or voice commands already used by another
    ''' call, and work out the next free custom ID.
    ''' </summary>
    Private Sub SaveCall(ByVal CallID As Integer)

        Dim i, n, z, MxID, UpdateRow As Integer
        Dim EntryText As String = ""
        Dim zStr As String = ""
        Dim CodeCh As Integer
        Dim CallDataSet As DataSet
        Dim CallRow As DataRow
        Dim CallAdapter As OleDb.OleDbDataAdapter
        Dim cb As OleDb.OleDbCommandBuilder
        Dim SqlStr As String = ""
        ' Custom call IDs start at 701; the loop below raises MxID past each custom ID it meets in
        ' ascending order.
        MxID = 701
        CallDataSet = New DataSet()

        On Error GoTo L3
        EntryText = Trim(TxtShort.Text)
        ' Length is measured after Trim, so "  AB " counts as 2 characters and is rejected.
        If Len(EntryText) < 3 Then
            Msg = "Short Name must have at least 3 characters."
            Main.CallMessage(1, 2, 2, "CallEditor", "")
            Exit Sub
        End If
        For i = 1 To Len(EntryText)
            'Acceptable codes 0-9=(48-57); A-Z=(65-90); a-z=(97-122)
            CodeCh = Asc(Mid(EntryText, i, 1))
            Select Case CodeCh
                ' ASCII digits, upper- and lower-case letters only; "AB-1" stops at the "-".
                Case 48 To 57, 65 To 90, 97 To 122
                    Continue For
                Case Else
                    Msg = "Short Name must be alphanumeric. No spaces and special characters."
                    Main.CallMessage(1, 2, 2, "CallEditor", "")
                    Exit Sub
            End Select
        Next
        'Acceptable beats codes 48 (0) - 57 (9)
        EntryText = Trim(TxtBeats.Text)
        ' Every character must be a digit before the range check, so "8a" is rejected here rather
        ' than failing in CInt.
        For i = 1 To Len(EntryText)
            CodeCh = Asc(Mid(EntryText, i, 1))
            If CodeCh < 48 Or CodeCh > 57 Then
                Msg = "Beats must be a number between 2 and 48."
                Main.CallMessage(1, 2, 2, "CallEditor", "")
                Exit Sub
            End If
        Next
        ' Accepts 2 to 48 beats inclusive; TestCall rejects routines over 48 beats with the same
        ' bound.
        If CInt(EntryText) < 2 Or CInt(EntryText) > 48 Then
            Msg = "Beats must be a number between 2 and 48."
            Main.CallMessage(1, 2, 2, "CallEditor", "")
            Exit Sub
        End If
        EntryText = Trim(TxtName.Text)
        If Len(EntryText) < 3 Then
            Msg = "Long Name must have at least 3 characters."
            Main.CallMessage(1, 2, 2, "CallEditor", "")
            Exit Sub
        End If
        EntryText = Trim(TxtVoice.Text)
        ' An empty voice command is only a warning: the save goes on unless the reply leaves
        ' MsgCode = 2. One or two characters always abort.
        Select Case Len(EntryText)
            Case 0
                Msg = "No Voice Command entered."
                Main.CallMessage(1, 18, 2, "CallEditor", "")
                If MsgCode = 2 Then
                    Exit Sub
                End If
            Case Is < 3
                Msg = "Voice Command must have at least 3 characters."
                Main.CallMessage(1, 2, 2, "CallEditor", "")
                Exit Sub
        End Select
        'Remove a # or % from definition text
        For i = 1 To Len(TxtDefinition.Text)
            ' "#" and "%" separate the step string from the text in the Definition column, so they
            ' are replaced with "-" in the text before it is stored.
            If Mid(TxtDefinition.Text, i, 1) = "#" Or Mid(TxtDefinition.Text, i, 1) = "%" Then
                Mid(TxtDefinition.Text, i, 1) = "-"
            End If
        Next
        ' ORDER BY CallID lets the MxID scan below walk the custom IDs in ascending order.
        SqlStr = "SELECT * FROM Calls ORDER BY CallID ASC;"
        CallAdapter = New OleDb.OleDbDataAdapter(SqlStr, Connection)
        CallAdapter.Fill(CallDataSet, "Calls")
        'Generate CallID for new Call
        For i = 0 To CallDataSet.Tables("Calls").Rows.Count - 1
            ' The row being updated is skipped by the duplicate checks, so a call may keep its own
            ' names and voice command.
            If CInt(CallDataSet.Tables("Calls").Rows(i).Item(0)) = CallID Then
                'Row for update
                UpdateRow = i
            Else    'Check if code exists already
                Msg = ""
                ' Item(3) and Item(4) are the short and long name columns, written the same way
                ' further down; comparison ignores case because names are stored upper-case.
                If UCase(CallDataSet.Tables("Calls").Rows(i).Item(3).ToString) = UCase(Trim(TxtShort.Text)) Then Msg = "Short Name"
                If UCase(CallDataSet.Tables("Calls").Rows(i).Item(4).ToString) = UCase(Trim(TxtName.Text)) Then Msg = "Long Name"
                If Trim(TxtVoice.Text) <> "" Then
                    ' Columns 15 to 29 are read as voice commands except 16 and 23, which a new
                    ' row sets to True.
                    For n = 15 To 29  'Check all voice commands
                        If Not n = 16 And Not n = 23 Then
                            If UCase(CallDataSet.Tables("Calls").Rows(i).Item(n).ToString) = UCase(Trim(TxtVoice.Text)) Then
                                'Exception for ordinary calls that have a combi code as short name
                                If Mid(CallDataSet.Tables("Calls").Rows(i).Item(4).ToString, 1, 1) <> "#" Then
                                    Msg = "Voice Command"
                                    Exit For
                                End If
                            End If
                        End If
                    Next
                End If
                If Msg <> "" Then   'Code exists
                    Msg += " already exists in another Call (" & CallDataSet.Tables("Calls").Rows(i).Item(4).ToString & ")."
                    Main.CallMessage(1, 2, 2, "CallEditor", "")
                    Exit Sub
                Else
                    ' Item(1) = 8 marks custom calls (a new row gets 8). z counts them and becomes
                    ' Item(2) of a new row.
                    If CInt(CallDataSet.Tables("Calls").Rows(i).Item(1)) = 8 Then
                        'Keep track of ID number to insert Custom Call (avoiding gaps)
                        z += 1
                        ' MxID climbs while custom IDs are contiguous: with 701, 702 and 704 it
                        ' goes 701 → 702 → 703, 704 does not match, and the new call gets 703.
                        If MxID = CInt(CallDataSet.Tables("Calls").Rows(i).Item(0)) Then MxID = MxID + 1
                    End If
                End If
            End If
        Next
        ' Square-bracket quoting lets the generated SQL use column names such as Short and Name,
        ' as in BTDelete.
        cb = New OleDb.OleDbCommandBuilder(CallAdapter)
        cb.QuotePrefix = "["
        cb.QuoteSuffix = "]"

        ' Update path: names are stored upper-cased, and only the text part of Definition is
        ' replaced.
        If CallID > 0 Then  'Update
            CallDataSet.Tables("Calls").Rows(UpdateRow).Item(3) = UCase(Trim(TxtShort.Text))
            CallDataSet.Tables("Calls").Rows(UpdateRow).Item(4) = UCase(Trim(TxtName.Text))
            zStr = CallDataSet.Tables("Calls").Rows(UpdateRow).Item(5).ToString
            ' An update keeps any "%" step string, which runs up to the last "#" (a combi step
            ' starts with "#" too, and the text holds none), and replaces only the text.
            If zStr = "" Or Mid(zStr, 1, 1) = "#" Then
                CallDataSet.Tables("Calls").Rows(UpdateRow).Item(5) = "#" & Trim(TxtDefinition.Text)
            ElseIf Mid(zStr, 1, 1) = "%" Then
                For i = Len(zStr) To 1 Step -1
                    If Mid(zStr, i, 1) = "#" Then
                        zStr = Mid(zStr, 1, i - 1)
                        CallDataSet.Tables("Calls").Rows(UpdateRow).Item(5) = zStr & "#" & Trim(TxtDefinition.Text)
                        Exit For
                    End If
                Next
            End If
            ' Beats are stored as two digits, 8 as "08".
            CallDataSet.Tables("Calls").Rows(UpdateRow).Item(9) = Format(CInt(Trim(TxtBeats.Text)), "00")
            CallDataSet.Tables("Calls").Rows(UpdateRow).Item(15) = Trim(TxtVoice.Text)
        Else    'New call
            ' IDs 701 to 899 give 199 custom calls; once MxID reaches 900 the insert is refused.
            If MxID > 899 Then
                Msg = "Cannot save more than 199 Custom Calls. Please delete obsolete calls and try again."
                Main.CallMessage(3, 2, 2, "CallEditor", "")
                Exit Sub
            End If
            ' A new row starts with a Definition of "#" plus text and no step string; TestCall
            ' adds the step string later through CallData mode 2.
            CallRow = CallDataSet.Tables("Calls").NewRow
            CallRow.Item(0) = MxID
            CallRow.Item(1) = 8
            CallRow.Item(2) = z
            CallRow.Item(3) = UCase(Trim(TxtShort.Text))
            CallRow.Item(4) = UCase(Trim(TxtName.Text))
            CallRow.Item(5) = "#" & Trim(TxtDefinition.Text)
            CallRow.Item(6) = 0
            CallRow.Item(7) = 0
            CallRow.Item(8) = 0
            CallRow.Item(9) = Format(CInt(Trim(TxtBeats.Text)), "00")
            CallRow.Item(10) = 0
            CallRow.Item(11) = ""
            CallRow.Item(12) = False
            CallRow.Item(13) = False 'User defined
            CallRow.Item(14) = False
            CallRow.Item(15) = Trim(TxtVoice.Text)
            CallRow.Item(16) = True
            CallRow.Item(23) = True 'Accessible
            CallDataSet.Tables("Calls").Rows.Add(CallRow)
        End If
        ' One Update sends either the single modified row or the single new row; Main's call array
        ' and this window's lists are then reloaded.
        CallAdapter.Update(CallDataSet, "Calls")
        Main.LoadCallArray()
        LoadCalls()

        Exit Sub

L3:
        Resume Next

    End Sub

    ''' <summary>
    ''' Writes the candidate animations in LstForms into Moves for one call, making two passes over
    ''' the list. The first pass only counts segments to replace (s1) and to add (MvToAdd) and asks
    ''' for confirmation. The second pass makes the changes in the dataset, which is then written
    ''' back with one Update.
    ''' </summary>
    Private Sub SaveMoves(ByVal CallID As Integer)

        Dim xVal, i, h, Key, s1, s2 As Integer
        Dim Act, zStr As String
        Dim Cb As OleDb.OleDbCommandBuilder
        Dim Act1 As String
        Dim tStr As String = ""
        Dim MoveAdapter As OleDb.OleDbDataAdapter
        Dim MoveData As DataSet
        Dim MoveRow As DataRow
        Dim MvToAdd, MvIndex As Integer
        Dim FoundID As Boolean
        Dim FoundAct As Boolean
        Act1 = ""
        Act = ""
        Dim ActList As New List(Of ListItem)
        MoveData = New DataSet()
        Dim SqlStr As String
        Dim FormID As Integer
        Dim DoSave As Boolean = False

        On Error GoTo L0

        ' Existing rows are copied into ActList as (FormID, Move string, row index) so each
        ' candidate can find the row for its formation.
        SqlStr = "SELECT * FROM Moves WHERE CallID = " & CallID & " ORDER BY FormID ASC;"
        MoveAdapter = New OleDb.OleDbDataAdapter(SqlStr, Connection)
        MoveAdapter.Fill(MoveData, "Move")
        Cb = New OleDb.OleDbCommandBuilder(MoveAdapter)

        'Save any existing Moves in an array
        If MoveData.Tables("Move").Rows.Count > 0 Then
            For i = 0 To MoveData.Tables("Move").Rows.Count - 1
                Act = MoveData.Tables("Move").Rows(i).Item(3).ToString
                ActList.Add(New ListItem(CInt(MoveData.Tables("Move").Rows(i).Item(2)), Act, CStr(i)))
            Next
        End If

        ' The Do loop runs at most twice: the DoSave = False pass ends with the confirmation and
        ' sets DoSave, the True pass leaves through Exit Do to the Update.
        Do

            'Scroll through all formations in LstForms and add or replace to table
            For i = 2 To LstForms.Items.Count - 1
                xVal = CType(LstForms.Items(i), ListItem).ListItemID
                ' Each candidate ID is CallID × 1000 + FormID; 703105 gives Int(703.105) = 703.
                ' Any other call's ID means LstForms was not built for this call, so nothing is
                ' written.
                If CInt(Int(xVal / 1000)) <> CallID Then
                    'ERROR. Inconsistent dataset
                    Main.VBeep(0)
                    Exit Sub
                End If
                ' 703105 − 703 × 1000 gives FormID 105.
                FormID = xVal - CallID * 1000
                Act = CType(LstForms.Items(i), ListItem).ListItemTag
                ' The candidate tag starts with a three-character formation field; Mid(Act, 4) is
                ' its segment "X" plus the four-character code, and Act1 is that code.
                Act1 = Mid(Act, 5, 4)
                zStr = CType(LstForms.Items(i), ListItem).ListItemNme
                FoundID = False
                FoundAct = False

                If ActList.Count > 0 Then
                    'Check if form exists already. FoundAct = True if exists
                    For Key = 0 To ActList.Count - 1
                        ' Only the Moves row for the same formation is searched for a segment with
                        ' the same code.
                        If ActList(Key).ListItemID = FormID Then
                            MvIndex = CInt(ActList(Key).ListItemNme)
                            FoundID = True
                            ' The row itself is read, not ActList's copy, so a second result for
                            ' the same formation builds on what the first one wrote.
                            tStr = MoveData.Tables("Move").Rows(MvIndex).Item(3).ToString
                            For j = 1 To Len(tStr)
                                If Mid(tStr, j, 1) = "X" And Mid(tStr, j + 1, 4) = Act1 Then
                                    'Add or replace only in DoSave mode
                                    If DoSave Then
                                        For k As Integer = j + 1 To Len(tStr)
                                            If Mid(tStr, k, 1) = "X" Then
                                                ' A matching segment that is followed by another is
                                                ' swapped for the new one: text before its "X", then
                                                ' the candidate segment, then the rest from the next
                                                ' "X".
                                                tStr = Mid(tStr, 1, j - 1) & Mid(Act, 4) & Mid(tStr, k)
                                                Exit For
                                            ElseIf k = Len(tStr) Then
                                                ' A matching last segment is simply replaced to the
                                                ' end of the string.
                                                tStr = Mid(tStr, 1, j - 1) & Mid(Act, 4)
                                                Exit For
                                            End If
                                        Next
                                    Else
                                        'Existing Action in CallID + FormID to be replaced
                                        s1 += 1
                                    End If
                                    FoundAct = True
                                    Exit For
                                End If
                            Next
                        End If
                    Next
                End If
                If FoundAct Then
                    If DoSave Then
                        MoveData.Tables("Move").Rows(MvIndex).Item(3) = tStr
                    End If
                Else
                    If DoSave Then
                        ' The formation already has a row but not this code, so the new segment is
                        ' appended to the row's Move string.
                        If FoundID Then
                            'MvIndex preserved from previous
                            MoveData.Tables("Move").Rows(MvIndex).Item(3) = tStr & Mid(Act, 4)
                            'Add action to existing moveID
                        Else   'Create new moveID
                            ' h and s2 remember the row added last in this pass. TestFormations
                            ' adds the arrangements of one formation one after another, so a
                            ' second candidate for the same new FormID is appended to that row
                            ' instead of adding another row with the same MvID.
                            If h = FormID Then  'Form moved before. Update moveID
                                tStr = MoveData.Tables("Move").Rows(s2).Item(3).ToString
                                MoveData.Tables("Move").Rows(s2).Item(3) = tStr & Mid(Act, 4)
                            Else    'Add new row
                                MoveRow = MoveData.Tables("Move").NewRow
                                MoveRow.Item(0) = CallID * 1000 + FormID
                                MoveRow.Item(1) = CallID
                                MoveRow.Item(2) = FormID
                                MoveRow.Item(3) = Act
                                MoveRow.Item(4) = ""
                                MoveRow.Item(5) = False
                                MoveData.Tables("Move").Rows.Add(MoveRow)
                                ' Kept so that a further candidate for this formation appends to
                                ' the row just added.
                                h = FormID
                                s2 = MoveData.Tables("Move").Rows.Count - 1
                            End If
                        End If
                    Else
                        'Add
                        MvToAdd += 1
                    End If
                End If
            Next i

            ' Nothing to replace or add means the list only repeats what is stored, so it beeps
            ' and writes nothing.
            If Not DoSave Then
                If s1 = 0 Then
                    If MvToAdd > 0 Then
                        Msg = "Going to add " & MvToAdd & " new Animation(s)."
                    Else
                        Main.VBeep(0)
                        Exit Sub
                    End If
                Else
                    If MvToAdd > 0 Then
                        Msg = "Going to replace " & s1 & " Animation(s) and add " & MvToAdd & " new Animation(s)."
                    Else
                        Msg = "Going to replace " & s1 & " Animation(s)."
                    End If
                End If
                Msg += vbCrLf & vbCrLf & "Continue?"
                Main.CallMessage(2, 12, 3, "CallEditor", "")
                If MsgCode = 3 Then Exit Sub
                ' From here the second pass repeats the same walk and writes the changes.
                DoSave = True
            Else
                Exit Do
            End If

        Loop

        ' Reached only through Exit Do on the DoSave pass; the builder created after Fill supplies
        ' the insert and update commands.
        MoveAdapter.Update(MoveData, "Move")
        MakeBackup(1)
        LoadCalls()

        Exit Sub

L0:
        Resume Next

    End Sub

    ''' <summary>
    ''' Writes to one Calls row. Mode 1 sets Gen to the number in setting; mode 2 stores setting as
    ''' the step string at the front of Definition, keeping the text part. Returns True, or the
    ''' default False when the user declines in mode 2, which makes TestCall stop.
    ''' </summary>
    Private Function CallData(ByVal CallID As Integer, ByVal setting As String, ByVal Mode As Integer) As Boolean

        Dim Definition As String = ""
        Dim Cb As OleDb.OleDbCommandBuilder
        Dim Adapter As OleDb.OleDbDataAdapter
        Dim DestrStr As String = ""
        Dim CallSet As New DataSet
        Dim i As Integer
        Dim sqlStr As String = ""

        On Error GoTo L3
        sqlStr = "SELECT CallID, Gen, Definition FROM Calls WHERE CallID = " & CallID & ";"
        Adapter = New OleDb.OleDbDataAdapter(sqlStr, Connection)
        Adapter.Fill(CallSet, "Calls")
        Cb = New OleDb.OleDbCommandBuilder(Adapter)
        Cb.QuotePrefix = "["
        Cb.QuoteSuffix = "]"

        Select Case Mode
            ' Mode 1 is used by TestCall with "1" when the call has a gender and the routine is
            ' gender-specific.
            Case 1  'CallGen
                CallSet.Tables("Calls").Rows(0).Item(1) = CInt(setting)
                Adapter.Update(CallSet, "Calls")
            Case 2
                'Check if call was last used as is
                Definition = CallSet.Tables("Calls").Rows(0).Item(2).ToString
                ' Three stored forms: empty gets only the step string, "#text" gets it as a
                ' prefix, "%steps#text" is compared with the new steps first.
                If Definition = "" Then
                    CallSet.Tables("Calls").Rows(0).Item(2) = setting
                ElseIf Mid(Definition, 1, 1) = "#" Then
                    CallSet.Tables("Calls").Rows(0).Item(2) = setting & Definition
                ElseIf Mid(Definition, 1, 1) = "%" Then
                    For i = Len(Definition) To 1 Step -1
                        ' The split here is at the last "#", as in LstCustom_SelectionChanged,
                        ' since a combi step also starts with "#".
                        If Mid(Definition, i, 1) = "#" Then
                            DestrStr = Mid(Definition, i)
                            Definition = Mid(Definition, 1, i - 1)
                            Exit For
                        End If
                    Next
                    ' Only a step string different from the stored one needs confirmation; an
                    ' equal one is rewritten unchanged.
                    If Definition <> setting Then
                        Msg = "The routine in Main Window is different from the one last used for this Custom Call."
                        Msg += vbCrLf & vbCrLf & "Is this intended?"
                        Main.CallMessage(2, 12, 4, "CallEditor", "")
                        ' Exiting here skips the Update, so the stored step string stays as it
                        ' was.
                        If MsgCode = 3 Then Exit Function
                        CallSet.Tables("Calls").Rows(0).Item(2) = setting & DestrStr
                        Definition = setting
                    End If
                End If
                Adapter.Update(CallSet, "Calls")
                ShowCalls(Definition)
        End Select

        ' A failing statement resumes through L3 and the function still returns True.
        Return True

L3:
        Resume Next

    End Function

    ''' <summary>
    ''' Starts a test run of the main window's routine for the selected custom call. A routine of a
    ''' single plain call offers fractionalize mode; otherwise every call is checked to be a plain
    ''' or combi call, the beats are checked, the step string is built and stored through CallData,
    ''' and the routine is run with IsCustom = 2.
    ''' </summary>
    Private Sub TestCall()

        Dim StartID, Endx As Integer
        Dim GenCall As Boolean = False
        Dim GenSpecific As Integer = 0
        Dim RoutRow As Integer
        Dim MacZ As String = ""
        Dim ClStr As String = ""
        Dim FormStr As String
        FormStr = ""

        Dim sData As String = ""
        Dim sCall As Integer

        'FRACTIONALIZE MODE 
        On Error GoTo L2
        ' Going through −1 makes the selection of index 1 count as a change even if it was already
        ' selected.
        Main.LstRoutine.SelectedIndex = -1
        Main.LstRoutine.SelectedIndex = 1
        If Backup.Count < 1 Then MakeBackup(0)
        ' The routine list holds its calls at indexes 1 to Count − 4 (see the loop below), so
        ' Count 5 is a routine of exactly one call and fewer than 5 is an empty routine.
        Select Case Main.LstRoutine.Items.Count
            Case 5
                sData = CType(Main.LstRoutine.Items(1), ListItem).ListItemTag.ToString
                ' A tag longer than 18 characters or without "." at position 4 is not a plain
                ' single call: a "C" at position 19 (combi) goes on to the normal test, anything
                ' else is rejected there.
                If Len(sData) > 18 Or Not Mid(sData, 4, 1) = "." Then
                    If Mid(sData, 19, 1) <> "C" Then
                        GenCall = True
                    End If
                    Exit Select
                End If
                ' Only a single plain call is offered for fractionalizing; refusing switches the
                ' fraction panel off and ends the test.
                Msg = "Do you want to fractionalize " _
                    & vbCrLf & vbCrLf & CType(Main.LstRoutine.Items(2), ListItem).ListItemNme & "?"
                Main.CallMessage(2, 12, 4, "CallEditor", "")
                If MsgCode = 3 Then
                    FractionOnOff(0)
                    Exit Sub
                Else
                    FractionOnOff(1)
                    LstCEGroups.SelectedIndex = -1
                    LstCEForms.SelectedIndex = -1
                    ChkCEFlip.IsChecked = False
                    IsLoad = False
                    Main.LstRoutine.SelectedIndex = -1
                    Main.LstRoutine.SelectedIndex = 2
                    ' 12 marks the fractionalize run started through Main.RoutRun.
                    IsCustom = 12
                    Main.RoutRun()
                    Exit Sub
                End If
            Case Is < 5
                Msg = "The routine in Main Window must have"
                Msg += vbCrLf & vbCrLf & "- more than one Call to create custom animations"
                Msg += vbCrLf & "- or one single Call to be fractionalized"
                Main.CallMessage(1, 2, 2, "CallEditor", "")
                Exit Sub
        End Select

        'NORMAL CALL TEST
        If Not GenCall Then
            GrdFraction.Visibility = Windows.Visibility.Hidden
            ' Only calls at indexes 1 to Count − 4 are checked; an empty tag skips the modifier
            ' test but still reaches the call-number lookup below.
            For RoutRow = 1 To Main.LstRoutine.Items.Count - 4
                sData = CType(Main.LstRoutine.Items(RoutRow), ListItem).ListItemTag.ToString
                If sData <> "" Then
                    If Len(sData) > 18 Or Not Mid(sData, 4, 1) = "." Then
                        If Mid(sData, 19, 1) <> "C" Then
                            GenCall = True
                            Exit For
                        End If
                    End If
                End If
                sCall = CInt(Mid(sData, 1, 3))
                ' GenSpecific = 1 marks the routine as gender-specific: a call with Gen > 0, or char
                ' 10 equal to "5" or "6" (char 27 for the second call of a combi).
                If MainWindow.CallArray(sCall).Gen > 0 Then GenSpecific = 1
                'Check BoyStep and GirlStep separately for Arrangements
                If Mid(sData, 10, 1) = "5" Or Mid(sData, 10, 1) = "6" Then GenSpecific = 1
                ' For a combi the second call's number and code sit at positions 22–24 and 27, and
                ' they are checked the same way.
                If Mid(sData, 19, 1) = "C" Then
                    sCall = CInt(Mid(sData, 22, 3))
                    If MainWindow.CallArray(sCall).Gen > 0 Then GenSpecific = 1
                    If Mid(sData, 27, 1) = "5" Or Mid(sData, 27, 1) = "6" Then GenSpecific = 1
                End If
            Next RoutRow
        End If

        'This should trap any action with modifiers
        If GenCall Then
            Msg = "Check the routine in Main Window. Only normal calls (including Custom Calls) can be used."
            Main.CallMessage(1, 2, 2, "CallEditor", "")
            Exit Sub
        End If

        ' BtStart.Tag is the three-digit ID set on selection; 0 means no custom call is loaded.
        StartID = CInt(BtStart.Tag.ToString)
        If StartID = 0 Then
            Main.VBeep(0)
            Exit Sub
        End If

        ' A gender-specific routine for a call that already has a non-zero gender stores Gen = 1
        ' for the call before continuing.
        If CallGender <> 0 And GenSpecific > 0 Then CallData(StartID, "1", 1)
        If GenSpecific = 1 Then
            ShowGen(SelArr)
        Else
            ShowGen(0)
        End If
        ' The beat total is read from OkCode after this call.
        Main.GetRoutineBeats(Main.LstRoutine.Items.Count - 2)

        'Check there is no more than 48 beats in the routine
        Endx = OkCode
        If Endx > 48 Then
            Msg = "The routine in Main Window has too many Beats to be recorded as a Custom Call."
            Main.CallMessage(1, 2, 2, "CallEditor", "")
            Exit Sub
        End If

        ' Val reads leading digits and gives 0 for text, so a non-numeric entry never triggers
        ' this warning.
        If Val(TxtBeats.Text) > Endx Then
            Msg = "The number of beats for the selected Custom Call is set higher than the total of beats"
            Msg += " in the routine. Continue?"
            Main.CallMessage(2, 12, 3, "CallEditor", "")
            If MsgCode = 3 Then
                Exit Sub
            End If
        End If

        Msg = "The routine in Main Window will be performed in order to test the Animation."
        Msg += vbCrLf & vbCrLf & "Do not interrupt!"
        Main.CallMessage(1, 2, 2, "CallEditor", "")
        ' Builds two strings. FormStr is a 13-character header: start formation, "X", the
        ' four-character code of the first call and five zeros, whose first three are later
        ' overwritten with the end formation. ClStr is one record per call: "%" plus code plus
        ' call number, or "#" plus the whole tag for a combi.
        For i = 1 To Main.LstRoutine.Items.Count - 3
            sData = CType(Main.LstRoutine.Items(i), ListItem).ListItemTag.ToString
            ' The row after the last call supplies the end formation (its characters 5–7), written
            ' into header positions 9–11.
            If i = Main.LstRoutine.Items.Count - 3 Then
                Mid(FormStr, 9, 3) = Mid(sData, 5, 3)
                Exit For
            ElseIf GenSpecific = 0 Then
                MacZ = "1" & Mid(sData, 9, 3)
            Else
                MacZ = Mid(sData, 8, 4)
            End If
            ' The header takes its code from the first call, which TestFormations later reads back
            ' as the arrangement (header characters 5–8).
            If i = 1 Then
                FormStr = Mid(sData, 5, 3) & "X" & MacZ & "00000"
            End If
            ' Combi tags are stored whole after "#", which is why ShowCalls reads a combi record
            ' as 35 characters.
            If Mid(sData, 19, 1) = "C" Then
                ClStr += "#" & sData
            Else
                ClStr += "%" & MacZ & Mid(sData, 1, 3)
            End If
        Next i

        ' The step string is saved into Definition before the run; declining the change there
        ' cancels the test.
        If Not CallData(StartID, ClStr, 2) Then Exit Sub
        FormStr += ClStr
        BtTest.Tag = FormStr
        ' TestFormations reads CustSteps and CustFailed after the run, so both are reset here
        ' before RoutRun.
        IsCustom = 2
        CustSteps = 0
        CustFailed = False
        Main.RoutRun()

        Exit Sub

L2:
        Resume Next

    End Sub

    ''' <summary>
    ''' Turns a finished test run into candidate animations. It rejects failed or over-long runs,
    ''' asks for one formation or a group, and then, for each formation where the source call has a
    ''' suitable stored animation, compiles the custom call through Main.InitCustomCall for one
    ''' arrangement or six. Each result goes into LstForms for preview and saving.
    ''' </summary>
    Public Sub TestFormations()

        Dim i, k, ArrCount, StartForm, Form1, k1, NForms, cArr As Integer
        Dim SourceCall, SecondCall As Integer
        Dim DoAll, DoAlt As Boolean
        Dim DisplaceStr, ArrStr, MvStr, SqlStr, Show As String
        Dim FormLabel, FormStr, MoveStr, ClStr As String
        Dim MoveAdapter, FormAdapter As OleDb.OleDbDataAdapter
        Dim MoveData, FormData As DataSet
        FormLabel = ""
        ArrStr = ""
        Show = ""
        DisplaceStr = ""
        FormStr = ""
        MvStr = ""
        MoveStr = ""
        ClStr = ""
        FormData = New DataSet()
        MoveData = New DataSet()
        SqlStr = ""

        On Error GoTo L11

        ' The main square is reset and restored before any checks; the same reset runs again at
        ' L10 on every way out.
        IsCustom = 0
        Main.ResetSquare()
        MakeBackup(1)

        ' The flag is cleared here and again before each compile, where Main.InitCustomCall's
        ' result is judged by it.
        If CustFailed Then
            Msg = "Errors occurred while running the Animation. You must fix errors in the routine in Main Window before it can be recorded."
            Main.CallMessage(3, 2, 2, "CallEditor", "")
            BtTest.Tag = ""
            CustFailed = False
            GoTo L10
        Else
            CustFailed = False
        End If

        ' More than 268 steps is refused; the percentage is how far over: 335 steps gives 335 /
        ' 268 × 100 − 100 = 25 %.
        If CustSteps > 268 Then
            Msg = "The routine in Main Window exceeds the maximum length for a Custom Call by " & CStr(CInt(CustSteps / 268 * 100 - 100)) & "%. "
            Msg += "It needs to be shortened."
            Main.CallMessage(3, 2, 2, "CallEditor", "")
            BtTest.Tag = ""
            GoTo L10
        End If

        'NORMAL CALL TEST: Continue with recording Animations
        If Mid(CType(Main.LstRoutine.Items(1), ListItem).ListItemTag, 19, 1) = "C" Then DoAll = True
        ' The header-plus-records string TestCall stored; empty or "0" means no test has been run
        ' since the tags were reset.
        MvStr = BtTest.Tag.ToString
        If MvStr = "" Or MvStr = "0" Then
            Main.VBeep(0)
        Else
            '103RDR..11.102PR..11.517PR..11.516JL102,KL
            ArrStr = Mid(MvStr, 5, 4)
            StartForm = CInt(Mid(MvStr, 1, 3))
            Msg = "Going to create Animation(s) for the Formation selected in Main Window."
            Msg += vbCrLf & vbCrLf & "Do you also want to create Animations for all other possible Formations" _
                & " (this may take some time)?"
            Main.CallMessage(2, 13, 4, "CallEditor", "")

            ' A reply of 1 abandons, 3 limits the search to the formation selected in the main
            ' window, 4 to its group; any other reply leaves the WHERE clause empty and queries
            ' every formation.
            Select Case MsgCode
                Case 1
                    GoTo L10
                Case 3  'Do for Selected Form only
                    Form1 = CInt(Mid(CType(Main.LstRoutine.Items(1), ListItem).ListItemTag, 5, 3))
                    SqlStr = "WHERE FormID = " & Form1 & " "
                Case 4  'Do for Formations in the Selected Group
                    ' Groups 2 to 5 are searched as such; otherwise a second code digit of "1" or
                    ' "2" selects group 1, and anything else a broad set of groups.
                    k = Main.GetFGroup(StartForm, False)
                    If k > 1 And k < 6 Then
                        SqlStr = "WHERE FGroup = " & k & " "
                    ElseIf Mid(ArrStr, 2, 1) = "1" Or Mid(ArrStr, 2, 1) = "2" Then
                        SqlStr = "WHERE FGroup = 1 "
                    Else
                        SqlStr = "WHERE FGroup < 15 OR FGroup = 16 OR FGroup = 18 "
                    End If
            End Select
            SqlStr = "SELECT FormID, Cts, Ends, FGroup, Name, Description from Formations " _
                 & SqlStr & "ORDER BY FGroup;"

            Main.BtRoutSave.Background = Windows.Media.Brushes.LightGray
            FormAdapter = New OleDb.OleDbDataAdapter(SqlStr, Connection)
            FormAdapter.Fill(FormData, "Forms")
            LstForms.Items.Clear()
            If CallGender > 0 Then
                ' These two text rows are indexes 0 and 1, which the LstForms handlers, BtRemove,
                ' BtRun and SaveMoves skip.
                LstForms.Items.Add("SOLUTIONS FOR SPECIFIC ARRANGEMENTS:")
            Else
                LstForms.Items.Add("SOLUTIONS FOR ALL ARRANGEMENTS:")
            End If
            LstForms.Items.Add(Space(8))

            'Add formation from source call
            If Mid(MvStr, 14, 1) = "#" Then
                'Combi
                SourceCall = CInt(Mid(MvStr, 15, 3))
                SecondCall = CInt(Mid(MvStr, 36, 3))
            Else
                ' A "%" record at 14 holds its code at 15–18 and the call at 19–21.
                SourceCall = CInt(Mid(MvStr, 19, 3))
            End If

            For i = 0 To FormData.Tables("Forms").Rows.Count - 1

                ' For a plain call, a code whose second digit is "3" needs a formation with a Cts
                ' value and "4" one with an Ends value; formations without it are skipped.
                If Not DoAll Then
                    Select Case True

                        'REMOVE DISCRETIONARY CUES FOR NORMAL CALLS
                        'This exception is ok for gen 2 & 4 Mvs
                        Case Mid(ArrStr, 2, 1) = "3" And FormData.Tables("Forms").Rows(i).Item(1).ToString = ""
                            Continue For
                        Case Mid(ArrStr, 2, 1) = "4" And FormData.Tables("Forms").Rows(i).Item(2).ToString = ""
                            Continue For

                    End Select
                End If

                ' NForms is written into the first three characters of MvStr, so each compile
                ' starts from the formation under test.
                NForms = CInt(FormData.Tables("Forms").Rows(i).Item(0))
                Mid(MvStr, 1, 3) = Format(NForms, "000")

                'SKIP ANIMATION FOR COUPLE CALL
                If SourceCall > 990 And SourceCall < 998 Then
                Else

                    ' Source calls 991 to 997 skip this lookup and the checks below and go
                    ' straight to compiling.
                    SqlStr = "SELECT MvID, Move FROM Moves WHERE MvID = " _
                        & (SourceCall * 1000 + NForms) & ";"
                    MoveData = New DataSet()
                    MoveAdapter = New OleDb.OleDbDataAdapter(SqlStr, Connection)
                    MoveAdapter.Fill(MoveData, "Move")
                    ' No stored animation of the source call for this formation means the call
                    ' cannot start from it.
                    If MoveData.Tables("Move").Rows.Count = 0 Then Continue For

                    ' For a combi the second call must also have an animation in this formation; a
                    ' DoAll routine without a second call is skipped entirely.
                    If DoAll Then
                        If SecondCall > 0 Then
                            'Also do for alt form as in source Combi
                            'Run only if it differs from EndForm
                            If SourceCall > 990 And SourceCall < 998 Then
                            Else
                                SqlStr = "SELECT MvID, Move FROM Moves WHERE MvID = " _
                                    & (SecondCall * 1000 + NForms) & ";"
                                MoveData = New DataSet()
                                MoveAdapter = New OleDb.OleDbDataAdapter(SqlStr, Connection)
                                MoveAdapter.Fill(MoveData, "Move")
                                If MoveData.Tables("Move").Rows.Count = 0 Then Continue For
                            End If
                        Else
                            Continue For
                        End If
                    Else

                        'SKIP ANIMATION IF ACTION IS NOT IN FORM
                        MoveStr = MoveData.Tables("Move").Rows(0).Item(1).ToString
                        ' A plain call is kept only if the source move has a segment "X" + ArrStr.
                        ' When Gen of the source call is 0, a segment "X1000" also qualifies.
                        DoAlt = False
                        For j = 1 To Len(MoveStr)
                            If Mid(MoveStr, j, 1) = "X" Then
                                If MainWindow.CallArray(SourceCall).Gen = 0 Then
                                    'Only for normal calls that don't affect only active
                                    If Mid(MoveStr, j + 1, 4) = "1000" _
                                        Or Mid(MoveStr, j + 1, 4) = ArrStr Then
                                        DoAlt = True
                                        Exit For
                                    End If
                                Else
                                    'Also do conservative calls regardless of active
                                    If Mid(MoveStr, j + 1, 4) = ArrStr Then
                                        DoAlt = True
                                        Exit For
                                    End If
                                End If
                                If Mid(MoveStr, j + 1, 4) = ArrStr Then
                                    DoAlt = True
                                    Exit For
                                End If
                            End If
                        Next j

                        ' A plain call's stored move must contain a segment matching the code;
                        ' otherwise the formation is skipped.
                        If Not DoAlt Then Continue For

                    End If

                End If

                'DOIT!
                '101RD..11.102PR..11.517PR..11.516JLHL102,KLCL
                k = CInt(FormData.Tables("Forms").Rows(i).Item(3))
                ' Formations with no solution are still passed to Main.ListForms here before
                ' compiling.
                Main.ListForms(k, NForms, True)
                ' Six tries (one per arrangement) for a gendered call, one otherwise.
                If CallGender > 0 Then
                    ArrCount = 6
                Else
                    ArrCount = 1
                End If
                ' The first arrangement tried is the code's first digit minus 1, with 0 raised to
                ' 1: "3…" starts at 2, "1…" at 1.
                k1 = CInt(Mid(ArrStr, 1, 1)) - 1
                If k1 = 0 Then k1 = 1
                ' k1 wraps from 6 back to 1, so six tries cover each arrangement once.
                For cArr = 1 To ArrCount
                    SquForm = NForms
                    'Display is determined by CallGender
                    'Note that Arrangement is forced to display correct form
                    'Force only the correct arrangement
                    Main.FasrClick("R", k1, True)
                    ' Cleared before each compile so a failure in one arrangement does not reject
                    ' the next.
                    CustFailed = False
                    If cArr > 1 Then
                        ' Later tries overwrite character 5, the first digit of the code, with k1
                        ' + 1: with k1 = 3 it becomes "4".
                        DisplaceStr = Mid(MvStr, 1, 4) & CStr(k1 + 1) & Mid(MvStr, 6)
                    Else
                        DisplaceStr = MvStr
                    End If
                    ClStr = Main.InitCustomCall(DisplaceStr)
                    ' An empty result or a failure flag drops this arrangement; the end formation
                    ' reached (EndForm) is written into positions 9–11.
                    If ClStr <> "" And Not CustFailed Then
                        'Complete Macro with additional data
                        Mid(ClStr, 9, 3) = Format(EndForm, "000")
                        FormLabel = FormData.Tables("Forms").Rows(i).Item(4).ToString _
                            & " " & FormData.Tables("Forms").Rows(i).Item(5).ToString
                        If CallGender > 0 Then FormLabel += " " & Main.GetArrName(k1) & " ARR."
                        ' The ID CallID × 1000 + NForms and the compiled string as tag are the
                        ' shape SaveMoves and RunClicked read.
                        LstForms.Items.Add(New ListItem(CInt(BtStart.Tag.ToString) * 1000 + NForms, ClStr, FormLabel))
                    End If
                    k1 += 1
                    If k1 > 6 Then k1 = 1
                Next cArr
            Next i
            ' Fewer than 3 items means only the two header rows are present.
            If LstForms.Items.Count < 3 Then
                Msg = "No solution for this call has been found."
                Main.CallMessage(1, 2, 2, "CallEditor", "")
            Else
                Msg = "Found " & CStr(LstForms.Items.Count - 2) & " Formation(s) for the selected Call."
                If CallGender > 0 Then
                    Msg += vbCrLf & vbCrLf & "Note that this is a gender-specific Call. Solutions are only for the indicated Arrangement."
                End If
                Main.CallMessage(1, 2, 2, "CallEditor", "")
                SetButtons(4)
            End If
        End If


' Every path ends here, including the early GoTo L10 ones: the square is reset and restored and
' the main routine reselected at index 2.
L10:
        Main.ResetSquare()
        MakeBackup(1)
        Main.LstRoutine.SelectedIndex = -1
        Main.LstRoutine.SelectedIndex = 2
        CallBlock = False
        Exit Sub

L11:
        Resume Next

    End Sub

    ''' <summary>
    ''' Merges a string of "M" sections into four per-dancer "Y" segments appended to ClStr. Within
    ''' a section each action code adds its data to the dancers it names, and dancers with fewer
    ''' steps are padded with "P" fillers up to the section's longest. Every output segment carries
    ''' the total step count z.
    ''' </summary>
    Public Function CompileMove(ByVal MStr As String, ByVal CSteps As Integer, ByVal ClStr As String) As String

        'Example: MJJ20321100000KJK...00510K
        'Y101X0201020810510Z
        'Y103X0201020810510Z
        Dim i, j, k, Pad, MS, z As Integer
        Dim Act1 As String
        Dim AnDat(4) As String
        Dim MvSteps(4) As Integer
        Act1 = ""
        Dim MvCode(4) As Integer
        Dim NJoins As Integer
        Dim ActCode As String = ""
        Dim Pat(2) As Integer
        Dim SStr(4) As String

        On Error GoTo L1
        ' AnDat(1) to AnDat(4) collect each dancer's actions across all sections; index 0 is
        ' unused.
        For i = 0 To 4
            AnDat(i) = ""
        Next i
        ' Only an "M" starts processing; the per-section step counts are reset for each one.
        For i = 1 To Len(MStr)
            If Mid(MStr, i, 1) = "M" Then
                For j = 0 To 4
                    MvSteps(j) = 0
                    MvCode(j) = 0
                    SStr(j) = ""
                Next j
                NJoins = 0
                ' Action codes open with "Y" or "J" and close at the next "Z" or "K"; ActCode is
                ' the text between.
                For MS = i + 1 To Len(MStr)
                    If Mid(MStr, MS, 1) = "Y" Or Mid(MStr, MS, 1) = "J" Then
                        For Pad = MS + 1 To Len(MStr)
                            If Mid(MStr, Pad, 1) = "Z" Or Mid(MStr, Pad, 1) = "K" Then
                                ActCode = Mid(MStr, MS + 1, Pad - MS - 1)
                                'Detect if it is animation of super dancers with joins "J..Z..K"
                                If Mid(MStr, MS, 1) = "J" Then
                                    ' A "J" action names its two dancers in characters 1 and 2 and
                                    ' its step count in 5–7.
                                    NJoins += 1
                                    MvCode(NJoins) = CInt(Mid(ActCode, 5, 3))
                                    Act1 = Mid(ActCode, 1, 2)
                                    'Place code and steps for dancer that do the animation
                                    j = 1
                                    Do
                                        k = CInt(Mid(ActCode, j, 1))
                                        ' Dancer numbers 5 to 8 fold onto 1 to 4: 6 becomes 2.
                                        If k > 4 Then k = k - 4
                                        MvSteps(k) = CInt(Mid(ActCode, 5, 3))
                                        If MvSteps(0) < MvSteps(k) Then MvSteps(0) = MvSteps(k)
                                        'Add code to Stepstring
                                        AnDat(k) = AnDat(k) & "J" & Act1 & Mid(ActCode, 3) & "K"
                                        j += 1
                                    Loop Until j > 2

                                Else    'For regular animations
                                    ' A regular action flags its dancers with "1" in characters
                                    ' 1–4, has its step count in 5–7, and everything from 8 is its
                                    ' data.
                                    For j = 1 To 4
                                        If Mid(ActCode, j, 1) = "1" Then
                                            MvSteps(j) = CInt(Mid(ActCode, 5, 3))
                                            If MvSteps(0) < MvSteps(j) Then MvSteps(0) = MvSteps(j)
                                            'Strip code
                                            AnDat(j) = AnDat(j) & Mid(ActCode, 8)
                                        End If
                                    Next j
                                End If

                                'If next move in MStr is "M" or last section
                                If Mid(MStr, Pad + 1, 1) = "M" Or Pad = Len(MStr) Then
                                    ' A section closes at the end of the string or when an "M"
                                    ' follows; dancers below the maximum get a filler. With dancer
                                    ' 1 at 6 steps and dancer 2 at 4, dancer 2 gets "P002" and
                                    ' dancers 3 and 4 with 0 get "P006".
                                    For j = 1 To 4
                                        If MvSteps(j) < MvSteps(0) Then
                                            AnDat(j) = AnDat(j) & "P" & Format(MvSteps(0) - MvSteps(j), "000")
                                        End If
                                    Next j
                                    ' z sums each section's longest step count, so every output
                                    ' segment reports the same total.
                                    z += MvSteps(0)
                                    ' Jumps to the Next of the outer loop, which goes on scanning
                                    ' for the next "M".
                                    GoTo NextMove

                                End If
                                ' Not the end of the section: leave the search for the closing
                                ' letter and look for the next opening one.
                                Exit For
                            End If
                        Next Pad
                    End If
                Next MS

            End If
NextMove:
        Next i

        For j = 1 To 4
            ActCode = "0000"
            Mid(ActCode, j, 1) = "1"
            ' Each dancer gets one segment with a one-hot code: for dancer 3 and z = 12 that is
            ' "Y0010012" + AnDat(3) + "Z".
            ClStr += "Y" & ActCode & Format(z, "000") & AnDat(j) & "Z"
        Next j

        Return ClStr

L1:
        Resume Next

    End Function

    ''' <summary>
    ''' Plays one animation string on the main square. The move ID gives call and start formation,
    ''' characters 5–8 of the string give the arrangement, and the call's beats and name are set
    ''' before Main.GetCall runs it.
    ''' </summary>
    Private Sub RunAnimation(ByVal MvID As Integer, ByVal ClStr As String)

        Dim Act As String = ""
        Dim AnimCall, AnimForm, k As Integer
        Dim BeatStr As String = ""

        On Error Resume Next
        ' 703105 splits into call 703 and formation 105.
        AnimCall = CInt(Int(MvID / 1000))
        AnimForm = MvID - AnimCall * 1000
        SquForm = AnimForm
        Main.SelectForm(AnimForm)
        ' Characters 1–3 are the formation field and 4 the "X", so 5–8 are the four-character
        ' code.
        Act = Mid(ClStr, 5, 4)
        Main.SetActsFromCode(Act)
        ' Same arrangement rule as TestFormations: first digit minus 1, with 0 raised to 1.
        k = CInt(Mid(Act, 1, 1)) - 1
        If k = 0 Then k = 1
        Flipped = 0
        Main.FasrClick("R", k, True)
        ActCode = Act
        BeatStr = MainWindow.CallArray(AnimCall).Beats
        ' Empty beats default to 6, two characters are read as a number, and any other length
        ' keeps the previous CrtBeats.
        Select Case Len(BeatStr)
            Case 0
                CrtBeats = 6
            Case 2
                CrtBeats = CInt(BeatStr)
            Case Else
        End Select
        CrtName = MainWindow.CallArray(AnimCall).FullName
        Main.WriteRoutine(MvID, "")
        ' The result of Main.GetCall is kept in OkCode.
        OkCode = Main.GetCall(ClStr, MvID)
        ' An IsCustom of 99 after the run is reported as a failed test and the backup restored.
        If IsCustom = 99 Then
            Msg = "Error testing Animation."
            Main.CallMessage(1, 2, 2, "Call Editor", "")
            MakeBackup(1)

        End If
        ' Callers set IsCustom (13 or 0) just for this run; it is cleared afterwards.
        IsCustom = 0

    End Sub

    ''' <summary>
    ''' Mode 0 hides the fraction panel and the formation display and clears the stored form and
    ''' fraction string; mode 1 shows the panel, loads the group list on first use, selects the
    ''' routine's call and grabs the dancer images. Other values do nothing.
    ''' </summary>
    Public Sub FractionOnOff(ByVal Mode As Integer)

        'Mode 0=All Off
        '1=Fractionalize mode on

        Select Case Mode
            Case 0
                GrdFraction.Visibility = Windows.Visibility.Hidden
                Main.GrdFloorTop.Visibility = Windows.Visibility.Visible
                Main.WShowFrms(False, 0)
                LstCEForms.Tag = "0"
                BtFractionalize.Tag = ""
                FractStatus(0)
            Case 1
                GrdFraction.Visibility = Windows.Visibility.Visible
                ' The group list is filled only the first time; later uses keep the groups already
                ' listed.
                If LstCEGroups.Items.Count = 0 Then
                    Main.CMListForms(0, True)
                    Main.WShowFrms(False, 0)
                End If
                Main.LstRoutine.SelectedIndex = -1
                Main.LstRoutine.SelectedIndex = 1
                ' Needs the routine's first row selected first, because the images are cropped
                ' from the floor as it then stands.
                GetDancers()
                ClearLabs(0)
                BtSaveFraction.Tag = ""
                FractStatus(0)
                Main.GrdFloorTop.Visibility = Windows.Visibility.Hidden
                Main.View1.Visibility = Windows.Visibility.Hidden
        End Select

    End Sub

    ''' <summary>
    ''' Cuts a picture of each of the 8 dancers out of an image of the main floor: the grid is
    ''' copied to the clipboard, ExFrames(0, k) positions are scaled to that image, and a square of
    ''' 50 × Scale pixels is cropped at each. The four beat labels are cleared as well.
    ''' </summary>
    Private Sub GetDancers()

        Dim bmp As Media.Imaging.CroppedBitmap
        Dim k As Integer
        Dim xMpy As Double
        Dim Img As Image
        Dim Mylabel As Label

        On Error GoTo L0
        ' Main.CopyGrid puts the floor image on the clipboard, which is read twice below.
        Main.CopyGrid("GrdFloor", 1, False)
        ' Positions are scaled by the image width over 4900: a 980-pixel image gives 0.2, so a
        ' dancer at 2450, 1200 is cropped at 490, 240.
        xMpy = Clipboard.GetImage.Width / 4900
        For k = 1 To 8
            Dim CropX As Integer = CInt(ExFrames(0, k, 0) * xMpy)
            Dim CropY As Integer = CInt(ExFrames(0, k, 1) * xMpy)
            Img = CType(GrdEditor.FindName("ImgDcr" & k), Image)
            ' A crop rectangle reaching past the image edge raises an error, which L0 resumes
            ' past, leaving that image unchanged.
            bmp = New Media.Imaging.CroppedBitmap(Clipboard.GetImage, New Int32Rect(CropX, CropY, _
                    CInt(50 * Scale), CInt(50 * Scale)))
            Img.Source = bmp
            ' Only dancers 1 to 4 have beat labels; 5 to 8 just get images.
            Select Case k
                Case 1, 2, 3, 4
                    Mylabel = CType(GrdEditor.FindName("LbDcr" & k), Label)
                    Mylabel.Content = ""
            End Select
        Next k
        LbDcr0.Content = ""
        Exit Sub

L0:
        Resume Next

    End Sub

    ''' <summary>
    ''' Lists the formations of the chosen group and, for any group after the first, selects the
    ''' first formation through −1 so the selection event fires even when index 0 was already
    ''' selected.
    ''' </summary>
    Private Sub LstCEGroups_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles LstCEGroups.SelectionChanged

        Dim i As Integer

        On Error Resume Next
        i = LstCEGroups.SelectedIndex
        Main.CMListForms(CType(LstCEGroups.SelectedItem, ListItem).ListItemID, True)
        ' Focus moves to the flip box in both cases.
        If i > 0 Then
            LstCEForms.SelectedIndex = -1
            LstCEForms.SelectedIndex = 0
        End If
        ChkCEFlip.Focus()

    End Sub

    ''' <summary>
    ''' Shows the chosen end formation on the main floor and stores its FormID in LstCEForms.Tag,
    ''' which ChkCEFlip_Click uses to redraw; no selection stores "0".
    ''' </summary>
    Private Sub LstCEForms_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles LstCEForms.SelectionChanged

        On Error Resume Next
        If LstCEForms.SelectedIndex > -1 Then
            ' A user's change of end formation wipes the beat labels, since their assignments
            ' referred to the previous formation.
            If Not IsLoad Then
                ClearLabs(2)
                ClearLabs(0)
            End If
            Main.WShowFrms(True, 0)
            Main.WShowFormation(CType(LstCEForms.SelectedItem, ListItem).ListItemID, -3)
            LstCEForms.Tag = CStr(CType(LstCEForms.SelectedItem, ListItem).ListItemID)
            'Indicates when LstForms has changed. Prevents one from loading previous zips with cues
        Else
            Main.WShowFrms(False, 0)
            LstCEForms.Tag = "0"
        End If
        ChkCEFlip.Focus()

    End Sub

    ''' <summary>
    ''' Flipping changes where the end positions lie, so the beat labels are cleared and the stored
    ''' formation redrawn; Fractionalize reads the box when it builds the end positions.
    ''' </summary>
    Private Sub ChkCEFlip_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles ChkCEFlip.Click

        On Error Resume Next
        ClearLabs(2)
        ClearLabs(0)
        If LstCEForms.Items.Count > 0 Then
            Main.WShowFrms(True, 0)
            Main.WShowFormation(CInt(LstCEForms.Tag.ToString), -3)
        End If

    End Sub

    Private Sub BtFractionalize_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles BtFractionalize.Click

        On Error Resume Next

        Fractionalize()

    End Sub

    ''' <summary>
    ''' Builds the closing move for one dancer between two frames of ExFrames: each position is x
    ''' and y as four digits and the third value as two, so x 1200, y 300, 5 gives "1200030005".
    ''' Both are passed to MainModule.GetMacroZ, and an empty result becomes "P004".
    ''' </summary>
    Private Function GetZip(ByVal id As Integer, ByVal a As Integer, ByVal b As Integer, ByVal Cpls As Boolean) As String

        Dim position1, position2, position3 As String

        On Error Resume Next
        position1 = Format(ExFrames(a, id, 0), "0000") _
            & Format(ExFrames(a, id, 1), "0000") _
            & Format(ExFrames(a, id, 2), "00")
        position2 = Format(ExFrames(b, id, 0), "0000") _
            & Format(ExFrames(b, id, 1), "0000") _
            & Format(ExFrames(b, id, 2), "00")
        position3 = MainModule.GetMacroZ(position1 & position2, Cpls)
        ' "P004" has the same "P" plus three digits shape as the fillers in CompileMove, here 4
        ' beats.
        If position3 = "" Then
            Return "P004"
        Else
            Return position3
        End If

    End Function

    ''' <summary>
    ''' Returns to step 1 of the fraction workflow and restores the backed-up square and routine
    ''' selection.
    ''' </summary>
    Private Sub BtBackFraction_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles BtBackFraction.Click

        On Error Resume Next
        FractStatus(0)

        MakeBackup(1)
        Main.LstRoutine.SelectedIndex = -1
        Main.LstRoutine.SelectedIndex = 2

    End Sub

    ''' <summary>
    ''' Previews the fractionalized string stored by Fractionalize as candidate animation (IsCustom
    ''' 13), using the three-digit formation at its start.
    ''' </summary>
    Private Sub BtRunFraction_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles BtRunFraction.Click

        Dim FuseFormID, startCall, MvID As Integer
        Dim ClStr As String = ""

        On Error Resume Next
        ' The colour doubles as state: only FractStatus(2), the success outcome, sets
        ' BtSaveFraction to LightSalmon.
        If BtSaveFraction.Background IsNot Media.Brushes.LightSalmon Then Exit Sub
        If BtSaveFraction.Tag.ToString = "" Then Exit Sub
        ClStr = BtSaveFraction.Tag.ToString
        FuseFormID = CInt(Mid(ClStr, 1, 3))
        startCall = CInt(BtStart.Tag.ToString)
        ' Same ID scheme as the Moves table: CallID × 1000 + FormID.
        MvID = startCall * 1000 + FuseFormID
        IsCustom = 13
        RunAnimation(MvID, ClStr)

    End Sub

    ''' <summary>
    ''' Colours the three fraction buttons for the workflow state: all grey, then 1 highlights
    ''' Fractionalize, 2 offers Save and Back, and 3 Back only. The Save and Run handlers test for
    ''' the LightSalmon set in mode 2.
    ''' </summary>
    Private Sub FractStatus(ByVal Mode As Integer)
        'Mode 0 = All not yet done
        'Mode 1 = Can continue with next step
        'Mode 2 = finished
        'Mode 3 = failed

        On Error Resume Next
        BtFractionalize.Background = Windows.Media.Brushes.LightGray
        BtSaveFraction.Background = Windows.Media.Brushes.LightGray
        BtBackFraction.Background = Windows.Media.Brushes.LightGray
        Select Case Mode
            Case 1
                BtFractionalize.Background = Windows.Media.Brushes.MediumTurquoise
            Case 2
                BtSaveFraction.Background = Windows.Media.Brushes.LightSalmon
                BtBackFraction.Background = Windows.Media.Brushes.MediumTurquoise
            Case 3
                BtBackFraction.Background = Windows.Media.Brushes.MediumTurquoise
        End Select

    End Sub

    ''' <summary>
    ''' Stores the fractionalized string as an animation of the current call in the formation its
    ''' first three characters name. It replaces a segment with the same code, appends a new segment
    ''' to the formation's row, or adds a new Moves row, asking each time.
    ''' </summary>
    Private Sub BtSaveFraction_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles BtSaveFraction.Click

        Dim ClStr As String
        Dim StartID, FormID, MveID, i As Integer
        Dim AddCode As Boolean = False
        Dim zStr As String = ""
        Dim aStr As String = ""
        Dim MoveData As DataSet
        MoveData = New DataSet()
        Dim MoveAdapter As OleDb.OleDbDataAdapter
        Dim cb As OleDb.OleDbCommandBuilder
        Dim FormRow As DataRow
        Dim FormName As String = ""
        Dim FormStr As String = ""
        Dim SqlStr As String = ""

        On Error GoTo L0
        If BtSaveFraction.Background IsNot Media.Brushes.LightSalmon Then Exit Sub
        If BtSaveFraction.Tag.ToString = "" Then Exit Sub
        ' The tag is the string Fractionalize built: three-character formation, "X",
        ' four-character code, then the rest; Mid(ClStr, 4) is the segment stored in the row.
        ClStr = BtSaveFraction.Tag.ToString
        '203ABLV0002000100040005P000PP001H,CX0000005000000400080007P000PP002H,X0000000000000400070006P000PP002HJ203ABLZKPZ
        FormID = CInt(Mid(ClStr, 1, 3))
        FormName = Main.GetFormName(FormID, False)
        StartID = CInt(BtStart.Tag.ToString)
        MveID = StartID * 1000 + FormID
        FormName = Main.GetFormName(FormID, False)
        FormStr = MainWindow.CallArray(StartID).FullName & " from " _
            & Trim(Mid(FormName, 1, 20)) & " " _
            & Trim(Mid(FormName, 21, 20))
        SqlStr = "SELECT * FROM Moves WHERE MvID = " & MveID & ";"
        MoveAdapter = New OleDb.OleDbDataAdapter(SqlStr, Connection)
        MoveAdapter.Fill(MoveData, "Move")
        cb = New OleDb.OleDbCommandBuilder(MoveAdapter)
        ' An existing row is spliced with the same rules as SaveMoves; otherwise a new row is
        ' created with the full string.
        If MoveData.Tables("Move").Rows.Count > 0 Then
            zStr = MoveData.Tables("Move").Rows(0).Item(3).ToString

            'Check if it already exists
            aStr = Mid(ClStr, 5, 4)
            ' Search for a segment with the same code; a match is replaced only after the user
            ' confirms.
            For i = 1 To Len(zStr)
                If Mid(zStr, i, 1) = "X" And Mid(zStr, i + 1, 4) = aStr Then
                    Msg = "This animation already exists in " _
                        & vbCrLf & vbCrLf & FormStr
                    Msg += vbCrLf & vbCrLf & "Replace?"
                    Main.CallMessage(2, 12, 3, "CallEditor", "")
                    If MsgCode = 3 Then
                        Exit Sub
                    End If
                    ' Same splice as in SaveMoves: up to the next "X" if one follows, otherwise to
                    ' the end.
                    For j As Integer = i + 1 To Len(zStr)
                        'Add code to replaced Animation
                        If Mid(zStr, j, 1) = "X" Then
                            zStr = Mid(zStr, 1, i - 1) & Mid(ClStr, 4) & Mid(zStr, j)
                            MoveData.Tables("Move").Rows(0).Item(3) = zStr
                            Exit For
                        ElseIf j = Len(zStr) Then
                            MoveData.Tables("Move").Rows(0).Item(3) = Mid(zStr, 1, i - 1) & Mid(ClStr, 4)
                            Exit For
                        End If
                    Next
                    AddCode = True
                    Exit For
                End If
            Next

            ' No matching code: the segment is appended to the row's Move string.
            If Not AddCode Then
                'Add code to new form
                Msg = "Going to add new animation to " _
                    & vbCrLf & vbCrLf & FormStr
                Msg += vbCrLf & vbCrLf & "Continue?"
                Main.CallMessage(2, 12, 3, "CallEditor", "")
                If MsgCode = 3 Then Exit Sub
                MoveData.Tables("Move").Rows(0).Item(3) = zStr & Mid(ClStr, 4)
            End If
        Else
            'Create row with new formation
            Msg = "Going to add new animation as " _
                & vbCrLf & vbCrLf & FormStr
            Msg += vbCrLf & vbCrLf & "Continue?"
            Main.CallMessage(2, 12, 3, "CallEditor", "")
            If MsgCode = 3 Then Exit Sub
            ' Columns follow SaveMoves' new rows: MvID, CallID, FormID, Move, an empty string and
            ' False.
            FormRow = MoveData.Tables("Move").NewRow
            FormRow(0) = StartID * 1000 + FormID
            FormRow(1) = StartID
            FormRow(2) = FormID
            FormRow(3) = ClStr
            FormRow(4) = ""
            FormRow(5) = False
            MoveData.Tables("Move").Rows.Add(FormRow)
        End If
        ' On success the fraction panel closes and the lists reload.
        MoveAdapter.Update(MoveData, "Move")

        FractionOnOff(0)
        LoadCalls()
        Exit Sub

L0:
        Resume Next

    End Sub

    ''' <summary>
    ''' Leaves fraction mode after confirmation, restoring the backup and reloading the lists;
    ''' unlike most handlers here it has no On Error statement.
    ''' </summary>
    Private Sub BtCancelFraction_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles BtCancelFraction.Click

        Msg = "Cancel Fraction Mode?"
        Main.CallMessage(2, 12, 3, "CallEditor", "")
        If MsgCode = 3 Then Exit Sub

        FractionOnOff(0)
        MakeBackup(1)
        Main.LstRoutine.SelectedIndex = 2
        LoadCalls()

    End Sub

    ''' <summary>
    ''' Click handler on the beat labels, attached outside this class. The digit after "LbDcr" picks
    ''' the label: 9 resets everything, 0 sets one beat for all dancers and clears labels 1–4, and
    ''' 1–4 set one dancer and clear label 0.
    ''' </summary>
    Private Sub LabsClick(sender As System.Object, e As System.Windows.RoutedEventArgs)

        Dim i As Integer
        Dim myLabel As Label

        On Error Resume Next
        myLabel = CType(sender, Label)
        ' Character 6 of "LbDcr3" is the digit 3.
        i = CInt(Mid(myLabel.Name, 6, 1))
        If i = 9 Then
            ClearLabs(0)
            FractStatus(0)
            If LstCEGroups.SelectedIndex > 0 And LstCEForms.SelectedIndex > -1 Then Main.WShowFrms(True, 0)
            Exit Sub
        End If
        ' The beat stored is the current value of the main window's scroll bar, rounded to an
        ' integer.
        myLabel.Content = CStr(CInt(Main.DrawScroll.Value))
        ClearLabs(2)
        myLabel.BorderBrush = Windows.Media.Brushes.MidnightBlue
        If i = 0 Then
            ClearLabs(1)
        Else
            LbDcr0.Content = ""
        End If
        ' A label with a beat makes Fractionalize usable.
        FractStatus(1)

    End Sub

    ''' <summary>
    ''' Mode 2 only clears the borders; mode 0 clears all five beat labels and the four assignment
    ''' labels, mode 1 everything but LbDcr0.
    ''' </summary>
    Private Sub ClearLabs(ByVal Mode As Integer)
        'Mode 0: All  1: All except LbDcr0  2: Borders only

        On Error Resume Next
        If Mode = 2 Then
            LbDcr0.BorderBrush = Windows.Media.Brushes.Transparent
            LbDcr1.BorderBrush = Windows.Media.Brushes.Transparent
            LbDcr2.BorderBrush = Windows.Media.Brushes.Transparent
            LbDcr3.BorderBrush = Windows.Media.Brushes.Transparent
            LbDcr4.BorderBrush = Windows.Media.Brushes.Transparent
            Exit Sub
        ElseIf Mode = 0 Then
            LbDcr0.Content = ""
            LbDcr0.Tag = ""
        End If
        LbDcr1.Content = ""
        LbDcr1.Tag = ""
        LbAssign1.Content = "-"
        LbAssign1.Tag = ""
        LbDcr2.Content = ""
        LbDcr2.Tag = ""
        LbAssign2.Content = "-"
        LbAssign2.Tag = ""
        LbDcr3.Content = ""
        LbDcr3.Tag = ""
        LbAssign3.Content = "-"
        LbAssign3.Tag = ""
        LbDcr4.Content = ""
        LbDcr4.Tag = ""
        LbAssign4.Content = "-"
        LbAssign4.Tag = ""

    End Sub

    ''' <summary>
    ''' Double-click clears one beat label and, for dancers 1–4, its assignment; when all five beat
    ''' labels end up empty the panel goes back to its initial state. Marking the event handled
    ''' stops it from travelling further.
    ''' </summary>
    Private Sub LabsDblClick(sender As System.Object, e As System.Windows.RoutedEventArgs)

        Dim i As Integer
        Dim n As String = ""
        Dim myLabel As Label

        On Error Resume Next
        myLabel = CType(sender, Label)
        myLabel.Content = ""
        myLabel.BorderBrush = Windows.Media.Brushes.Transparent
        i = CInt(Mid(myLabel.Name, 6, 1))
        If i = 0 Then
        Else
            myLabel = CType(GrdFraction.FindName("LbAssign" & i), Label)
            myLabel.Content = "-"
        End If
        ' The five contents are joined, so an empty result means every beat label is blank.
        For i = 0 To 4
            myLabel = CType(GrdFraction.FindName("LbDcr" & i), Label)
            n &= myLabel.Content.ToString
        Next
        If n = "" Then
            ClearLabs(2)
            ClearLabs(0)
            FractStatus(0)
        End If
        e.Handled = True

    End Sub

    ''' <summary>
    ''' Cuts the single call at the beats set in the labels and joins each dancer to the chosen end
    ''' formation. A first SetFractions pass truncates every dancer's actions. End positions are
    ''' then worked out, automatically or from image tags, zip moves computed per dancer, and a
    ''' second SetFractions pass appends those zips. The result is stored in BtSaveFraction.Tag and
    ''' run through Main.GetCall with IsCustom 19.
    ''' </summary>
    Private Sub Fractionalize()

        Dim OutStr As String
        Dim EndNum, CnStep, i, j As Integer
        Dim PosStr As String
        Dim FormAdapter As OleDb.OleDbDataAdapter
        Dim FormData As DataSet
        Dim EndID, EndCutOff, PosY, PosX, zDist, MvID As Integer
        Dim ImageBox As Image
        Dim DcrLabel, AssignLab As Label
        Dim TagDigit As String = ""
        Dim Distance(4) As Integer
        Dim FormStr As String = ""
        Dim ZStrip As String = "0000"
        Dim PileUp As String = "00000000"
        Dim EndPositions As String = ""
        Dim SqlStr As String
        Dim AutoAssign As Boolean

        On Error GoTo L3
        ' The scroll bar maximum is the call's full length, used as the beat for any dancer
        ' without its own label.
        CnStep = CInt(Main.DrawScroll.Maximum)
        If Len(BtFractionalize.Tag.ToString) < 15 Then
            Msg = "Cannot recognize routine in Main Window. Please cancel and repeat from Step 2."
            Main.CallMessage(1, 2, 2, "CallEditor", "")
        End If
        'Get end formation
        If LstCEForms.SelectedIndex > -1 Then
            EndNum = CType(LstCEForms.SelectedItem, ListItem).ListItemID
        End If
        ' No selected end formation leaves EndNum at 0.
        If EndNum = 0 Then
            Msg = "No End Formation selected."
            Main.CallMessage(1, 2, 2, "CallEditor", "")
            Exit Sub
        End If

        'Get start formation. Dancer positions in ExFrames(0, i)
        If LbDcr0.Content.ToString <> "" Then
            ' A beat in LbDcr0 applies to all four dancers.
            For i = 1 To 4
                Distance(i) = CInt(LbDcr0.Content.ToString)
            Next i
        Else

            'Get numbered dancer assignments
            For i = 1 To 4
                AssignLab = CType(GrdFraction.FindName("LbAssign" & i), Label)
                DcrLabel = CType(GrdFraction.FindName("LbDcr" & i), Label)
                ' An empty dancer label uses the full length; a filled one must come with
                ' assignment digits in its LbAssign tag.
                If DcrLabel.Content.ToString = "" Then
                    'Assume it uses all four #
                    Distance(i) = CnStep
                Else
                    Distance(i) = CInt(DcrLabel.Content.ToString)
                    For j = 1 To 2
                        TagDigit = Mid(AssignLab.Tag.ToString, j, 1)
                        If Not TagDigit = "" Then
                            ' PileUp marks each of the 8 end positions claimed by an assignment
                            ' digit; a digit seen twice is a conflict. Tags "15", "26", "37", "48"
                            ' fill it as "12345678", while "15" twice fails on the second "1".
                            If Mid(PileUp, CInt(TagDigit), 1) = "0" Then
                                Mid(PileUp, CInt(TagDigit), 1) = TagDigit
                            Else
                                PileUp = "X"
                                GoTo L0
                            End If
                        End If
                    Next j
                End If
            Next i
        End If

        'Check if location assignments have inconsistencies
        If PileUp <> "00000000" Then
            ' Once any assignment exists, all 8 positions must be covered; a remaining "0" is a
            ' conflict.
            For i = 1 To 8
                If Mid(PileUp, i, 1) = "0" Then
                    PileUp = "X"
                    Exit For
                End If
            Next i
        End If
L0:
        ' Reached in sequence and by GoTo from later checks; any conflict ends the run with one
        ' message.
        If PileUp = "X" Then
            Msg = "The assignments to the selected End Formation are not consistent."
            Msg += vbCrLf & vbCrLf & "Assignment must be either made for 'All' or cover the 4 sets of dancers individually, "
            Msg += "showing numbers 1 to 8."
            Main.CallMessage(1, 2, 2, "CallEditor", "")
            Exit Sub
        End If

        'Get object beats. Dancer positions in ExFrames(273, i)
        FormStr = SetFractions(BtFractionalize.Tag.ToString, EndNum, False)
        ' The first pass returns the truncated string, or empty when a dancer label is blank;
        ' anything under 15 characters counts as inconsistent.
        If FormStr = "" Or Len(FormStr) < 15 Then
            PileUp = "X"
            GoTo L0
        End If

        ' SetFractions returns the longest beat in MsgCode and the concentric pairs in Msg; both
        ' are copied before any other message can overwrite them.
        EndCutOff = MsgCode
        ZStrip = Msg
        ' Without assignments the end positions come from Main.CMGetFormation for the shared beat,
        ' and positions 5–8 are the first four shifted by 4: "3712" gives "37127356".
        If PileUp = "00000000" Then

            'If all details were not in assignments fill in rest automatically
            AutoAssign = True
            Main.LstCMForms.Tag = CStr(EndNum)
            EndPositions = Main.CMGetFormation(CInt(LbDcr0.Content.ToString), False)
            If EndPositions = "" Then Exit Sub
            EndPositions += "0000"
            For i = 1 To 4
                EndID = CInt(Mid(EndPositions, i, 1))
                EndID += 4
                If EndID > 8 Then EndID -= 8
                Mid(EndPositions, i + 4, 1) = CStr(EndID)
            Next
        End If

        PosStr = ""

        'Reset values on ExFrame.
        For EndID = 213 To 271
            ' Frames 213 to 271 of every dancer are reset to 0, 0 and −1 before the new positions
            ' are stored.
            For i = 0 To 8
                ExFrames(EndID, i, 0) = 0
                ExFrames(EndID, i, 1) = 0
                ExFrames(EndID, i, 2) = -1
            Next
        Next

        FormData = New DataSet()
        SqlStr = "SELECT * FROM Formations WHERE FormID = " & EndNum & ";"
        FormAdapter = New OleDb.OleDbDataAdapter(SqlStr, Connection)
        FormAdapter.Fill(FormData, "Form")
        ' Columns 1 to 8 of the formation row hold each position as x (4 digits), y (4 digits) and
        ' a two-digit step value.
        For EndID = 1 To 8
            PosStr = FormData.Tables("Form").Rows(0).Item(EndID).ToString
            CnStep = CInt(Mid(PosStr, 9, 2))

            'Set values on ExFrame.
            Select Case ChkCEFlip.IsChecked
                Case False
                    PosX = CInt(Mid(PosStr, 1, 4))
                    PosY = CInt(Mid(PosStr, 5, 4))
                ' Flipping swaps x and y, mirrors the new y against 4400 and adds 8 to the step
                ' value modulo 32: x 1000, y 2000, step 30 becomes x 2000, y 3400, step 6.
                Case True
                    PosX = CInt(Mid(PosStr, 5, 4))
                    PosY = 4400 - CInt(Mid(PosStr, 1, 4))
                    CnStep += 8
                    If CnStep > 31 Then CnStep -= 32

            End Select

            ' Automatic mode finds which dancer ends on this position in EndPositions; manual mode
            ' reads the single-digit tag of the main grid's image for this position.
            If AutoAssign Then
                'From cut in start formation to end formation
                For i = 1 To 8
                    If CInt(Mid(EndPositions, i, 1)) = EndID Then
                        j = i
                        Exit For
                    End If
                Next
            Else
                ImageBox = CType(Main.GrdMain.FindName("Frm" & EndID), Image)
                If IsNothing(ImageBox.Tag.ToString) Then
                    PileUp = "X"
                    GoTo L0
                Else
                    TagDigit = ImageBox.Tag.ToString
                    'Previously assigned
                    If TagDigit = "" Or Not Len(TagDigit) = 1 Then
                        PileUp = "X"
                        GoTo L0
                    End If
                    j = CInt(TagDigit)
                End If
            End If
            ' Frame 273 receives the end position of dancer j.
            ExFrames(273, j, 0) = PosX
            ExFrames(273, j, 1) = PosY
            ExFrames(273, j, 2) = CnStep

            'Set zips only if the dancer is not part of a concentric move
            If j < 5 Then
                ' Dancers 1 to 4 get a zip from their cut frame to the end frame, except those
                ' named in the concentric pairs, which are handled after the loop.
                For zDist = 1 To 4
                    If CInt(Mid(ZStrip, zDist, 1)) = j Then GoTo L2
                Next zDist
                ZipMacro(j) = GetZip(j, Distance(j), 273, False)
            End If
L2:
        Next

        ' Each pair sits in two characters of ZStrip; the first digit names the dancer whose beat
        ' is used, and its zip is built from frames 271 and 272 after Main's centre macro.
        If Not ZStrip = "0000" Then
            'Complete concentric or cloverleaf
            zDist = CInt(Mid(ZStrip, 1, 1))
            If zDist > 0 Then
                ExMacroCCenter(Mid(ZStrip, 1, 2), Distance(zDist), 273)
                ZipMacro(zDist) = GetZip(zDist, 271, 272, True)
            End If
            zDist = CInt(Mid(ZStrip, 3, 1))
            If zDist > 0 Then
                ExMacroCCenter(Mid(ZStrip, 3, 2), Distance(zDist), 273)
                ZipMacro(zDist) = GetZip(zDist, 271, 272, True)
            End If
        End If

        ' The second pass takes the first pass's string and appends each dancer's zip, adding 4
        ' beats to every segment.
        OutStr = SetFractions(FormStr, 0, True)

        ' The 4 extra beats of the zips extend the cut-off as well.
        EndCutOff += 4

        'Add code stored to run test button when selected
        BtSaveFraction.Tag = OutStr
        ' The formation field at the start of OutStr gives the move ID under the current call.
        MvID = CInt(BtStart.Tag.ToString) * 1000 + CInt(Mid(OutStr, 1, 3))
        ExRound(EndCutOff, 8)

        ' 19 marks the fractionalize test run.
        IsCustom = 19
        OkCode = Main.GetCall(OutStr, MvID)

        Exit Sub

L3:
        Resume Next

    End Sub

    ''' <summary>
    ''' Works in two passes. With AddZips False it takes one "Y…Z" segment per dancer from the call
    ''' string, cuts each at that dancer's beat through MacFraction and pads shorter dancers to the
    ''' longest; the longest beat comes back in MsgCode and the concentric pairs in Msg. With
    ''' AddZips True it extends each segment's beat field by 4 and closes it with the dancer's zip.
    ''' </summary>
    Private Function SetFractions(ByVal ClStr As String, ByVal EndID As Integer, ByVal AddZips As Boolean) As String

        'Build and fractionalize formations based on where the break is and/or
        'the position of the animation

        Dim StopZ As String = ""
        Dim EndStr As String = ""
        Dim ActStr As String
        Dim i, j As Integer
        Dim Distance() As Integer
        Dim Z2, StepZ, FormZ, c, Mvz As Integer
        Dim Prog As String = "0000"
        Dim fSet(4) As String
        Dim Jg(4) As Integer
        Dim ArrStr As String = ""
        Dim DcrLabel As Label
        Dim PileStr As String

        On Error GoTo L26
        'Reset
        For i = 1 To 4
            fSet(i) = ""
        Next i
        ' fSet(0) holds the input and later the output; fSet(1) to fSet(4) hold one segment per
        ' dancer.
        fSet(0) = ClStr
        ' Scanning starts at 14, after the 13-character header.
        For StepZ = 14 To Len(fSet(0))

            'NORMAL Y...Z animation form
            If Mid(fSet(0), StepZ, 1) = "Y" Then
                For FormZ = StepZ + 1 To Len(fSet(0))

                    If Mid(fSet(0), FormZ, 1) = "Z" Then
                        ' A segment's code follows its "Y": a digit of 1, 5 or 6 in place i means
                        ' dancer i takes part.
                        ArrStr = Mid(fSet(0), StepZ + 1, 4)
                        For i = 1 To 4
                            c = CInt(Mid(ArrStr, i, 1))
                            If c = 1 Or c = 5 Or c = 6 Then
                                If Jg(i) = 0 Then
                                    If Not AddZips Then
                                        ' Codes 5 and 6 mark a pair: the first dancer is written
                                        ' as i (5) or i + 4 (6), and the next 5 or 6 dancer is
                                        ' claimed the same way, so "5500" gives Prog "1200".
                                        If c = 5 Or c = 6 Then
                                            If c = 5 Then
                                                Mid(Prog, i, 1) = CStr(i)
                                            Else
                                                Mid(Prog, i, 1) = CStr(i + 4)
                                            End If
                                            For j = i + 1 To Len(ArrStr)
                                                c = CInt(Mid(ArrStr, j, 1))
                                                If c = 5 Or c = 6 Then
                                                    Jg(j) = j
                                                    If c = 5 Then
                                                        Mid(Prog, j, 1) = CStr(j)
                                                    Else
                                                        Mid(Prog, j, 1) = CStr(j + 4)
                                                    End If
                                                    Exit For
                                                End If
                                            Next j
                                        End If
                                    End If
                                    ' StopZ lists the dancers in segment order, so the output
                                    ' keeps the input's segment sequence.
                                    StopZ &= i
                                    If AddZips Then
                                        ' The zip pass rewrites the beat field, characters 6–8 of
                                        ' the segment, with 4 more: "012" becomes "016".
                                        EndStr = Mid(fSet(0), StepZ, FormZ - StepZ)
                                        Mid(EndStr, 6, 3) = Format(CInt(Mid(EndStr, 6, 3)) + 4, "000")
                                        If Not ZipMacro(i) = "" Then
                                            fSet(i) = EndStr & ZipMacro(i) & "Z"
                                        Else
                                            fSet(i) = EndStr & "P004Z"
                                        End If
                                    Else
                                        ' The first pass keeps the whole segment including its
                                        ' closing "Z", which later marks the end of the last
                                        ' action.
                                        EndStr = Mid(fSet(0), StepZ, FormZ - StepZ + 1)
                                        fSet(i) = EndStr
                                    End If
                                    Jg(i) = i
                                    ' One dancer per segment: having claimed one, the scan goes on
                                    ' to the next character.
                                    GoTo L0
                                End If
                            End If
                        Next
                        Exit For

                    End If
                Next

            End If
L0:
        Next

        'Put end formation code
        fSet(0) = Mid(fSet(0), 1, 13)
        ' The first pass writes the end formation into header positions 9–11; the second passes 0
        ' and keeps it.
        If EndID > 0 Then Mid(fSet(0), 9, 3) = Format(EndID, "000")

        If AddZips Then
            ' The zip pass already closed each segment with "Z", so nothing more is added.
            For i = 1 To Len(StopZ)
                fSet(0) &= fSet(CInt(Mid(StopZ, i, 1)))
            Next

            Return fSet(0)
        End If
        ReDim Distance(4)
        ActStr = ""
        PileStr = "000"

        'Get destination distance for numbered formations
        If LbDcr0.Content.ToString <> "" Then
            ' The beats come from the labels, as in Fractionalize; a blank dancer label in
            ' individual mode returns an empty string.
            Distance(0) = CInt(LbDcr0.Content.ToString)
            For i = 1 To 4
                Distance(i) = Distance(0)
            Next i
        Else
            For i = 1 To 4
                DcrLabel = CType(CallEditor.FindName("LbDcr" & i), Label)
                If DcrLabel.Content.ToString = "" Then
                    'Error: All digits need to be used
                    Return ""
                Else
                    Distance(i) = CInt(DcrLabel.Content.ToString)
                End If
                If Distance(0) < Distance(i) Then Distance(0) = Distance(i)
            Next i
        End If

        For i = 1 To 4
            ' Dancers that head no segment are left out.
            If fSet(i) = "" Then Continue For

            Mvz = 0
            If CInt(Mid(fSet(i), 6, 3)) > Distance(i) Then
                'Adjust end of beats
                EndStr = Mid(fSet(i), 1, 5) & Format(Distance(i), "000")
            Else
                EndStr = Mid(fSet(i), 1, 8)
            End If
            ' The new beat field is always the dancer's cut beat, whatever the segment held.
            EndStr = Mid(fSet(i), 1, 5) & Format(Distance(i), "000")

            For Z2 = 9 To Len(fSet(i))
                Select Case Mid(fSet(i), Z2, 1)
                    Case "P", "T", "L", "R", "S", "H", "C", "I"
                        For c = Z2 + 1 To Len(fSet(i))
                            Select Case Mid(fSet(i), c, 1)
                                Case "P", "T", "L", "R", "S", "H", "C", "I", "Z"
                                    'Get name and beats of the move
                                    ActStr = Mid(fSet(i), Z2, c - Z2)
                                    ' Mvz is the running beat total up to and including this
                                    ' action.
                                    FormZ = CInt(Right(ActStr, 3))
                                    Mvz += FormZ
                                    ' Actions are kept until the cut; the one that crosses it is
                                    ' shortened. With a cut of 8 and actions of 4 and 6 beats, the
                                    ' second reaches 10 and is cut to 2.
                                    Select Case Mvz
                                        Case Is < Distance(i)
                                            EndStr &= ActStr
                                        Case Is = Distance(i)
                                            EndStr &= ActStr
                                            GoTo L25
                                        Case Is > Distance(i)
                                            ActStr = MacFraction(ActStr, Mvz, Distance(i))
                                            EndStr &= ActStr
                                            GoTo L25
                                    End Select
                                    Exit For
                            End Select
                        Next
                    Case Else
                        'Other codes are ignored
                End Select

            Next
L25:
            fSet(i) = EndStr

            ' A dancer cut before the longest beat gets a filler: cuts of 5 and 8 give "P003" for
            ' the first.
            If Distance(i) < Distance(0) Then
                'If formation ends before Max Beats, issue Finished Fillers
                fSet(i) = fSet(i) & "P" & Format(Distance(0) - Distance(i), "000")
            End If
        Next i

        'Complete formation stack from StopZ
        For i = 1 To Len(StopZ)
            ' Segments are joined in StopZ order, each closed with "Z".
            fSet(0) &= fSet(CInt(Mid(StopZ, i, 1))) & "Z"
        Next

        ' Side outputs read by Fractionalize straight after the call.
        Msg = Prog
        MsgCode = Distance(0)
        Return fSet(0)

L26:
        Resume Next

    End Function

    ''' <summary>
    ''' Shortens one action to its kept beats, scaling its fields by letter: T a one-digit part, H
    ''' an angle and a letter code, L a four-digit amount, R a part and a leg amount. The last three
    ''' characters always become the kept beat count; other letters only get that.
    ''' </summary>
    Public Function MacFraction(ByVal macro As String, ByVal steps As Integer, ByVal cut As Integer) As String

        Dim KeptBeats As Integer
        Dim Part, Amount As Integer
        Dim n As Single
        Dim m As Single
        Dim RBits As String = "000"

        On Error GoTo L0
        Dim i As Integer
        Dim LegFirst As Boolean
        Dim LegLast As Boolean
        Dim LegBeats As Integer
        Dim LStartSet, Active As Boolean

        ' i is the macro's beat count. KeptBeats is the number of beats kept: cut − running total +
        ' i. For example, a 6-beat macro that brings the total to 14 against a cut of 10 keeps 2.
        i = CInt(Right(macro, 3))
        KeptBeats = cut - steps + i
        '020tJ45K
        '020hJ85K

        Select Case Mid(macro, 1, 1)
            ' The one-digit part is scaled and rounded up: 4 of 6 beats keeping 2 gives Ceiling(8
            ' / 6) = 2.
            Case "T"
                Part = CInt(Mid(macro, 3, 1))
                Part = CInt(Math.Ceiling(Part * (i - (steps - cut)) / i))
                Mid(macro, 3, 1) = CStr(Part)
            Case "H"
                ' Characters 7–12 are an angle in radians that moves toward π / 2 in proportion to
                ' the beats kept: 0.5 keeping 3 of 6 becomes 0.5 + 1.0708 × 0.5 ≈ 1.0354.
                n = CSng(Mid(macro, 7, 6))
                m = Math.PI / 2
                If n < m Then
                    n = (m - n) * KeptBeats / i + n
                Else
                    n = (n - m) * KeptBeats / i + m
                End If
                Mid(macro, 7, 6) = Format(n, "0.0000")
                ' Format follows the current culture, so a decimal comma is turned back into a
                ' point.
                If Mid(macro, 8, 1) = "," Then Mid(macro, 8, 1) = "."
                ' The digit at 2 times 8, scaled to the kept beats, becomes a lower-case letter:
                ' "1" keeping 3 of 6 gives 4, stored as "e".
                Part = CInt(CInt(Mid(macro, 2, 1)) * 8 * KeptBeats / i)
                Mid(macro, 2, 1) = Chr(Part + 97)
            ' The four-digit amount is scaled and rounded: 160 keeping 3 of 6 gives "0080".
            Case "L"
                'L0160
                Amount = CInt(CInt(Mid(macro, 2, 4)) * KeptBeats / i)
                Mid(macro, 2, 4) = Format(Amount, "0000")
            ' Part is characters 4–5 and Amount 6–9; the code at character 2 is looked up through
            ' ExMacroGetRBits.
            Case "R"
                'R2002420hJ
                Part = CInt(Mid(macro, 4, 2))
                Amount = CInt(Mid(macro, 6, 4))
                ' LegBeats is the Amount field divided by 100, and bit 3 of RBits chooses between the
                ' two branches below when LegBeats > 0.
                LegBeats = CInt(CInt(Mid(macro, 6, 4)) / 100)
                LegFirst = False
                LegLast = False
                LStartSet = False
                Active = False
                RBits = ExMacroGetRBits(CInt(Mid(macro, 2, 1)))
                If Mid(RBits, 1, 1) = "1" Then Active = True
                If Mid(RBits, 2, 1) = "1" Then LStartSet = True
                If Mid(RBits, 3, 1) = "0" And LegBeats > 0 Then LegFirst = True
                If Mid(RBits, 3, 1) = "1" And LegBeats > 0 Then LegLast = True

                ' No leg: the part is scaled like T.
                If Not LegFirst And Not LegLast Then
                    Part = CInt(Math.Ceiling(Part * (i - (steps - cut)) / i))
                    Mid(macro, 4, 2) = Format(Part, "00")
                End If

                If LegFirst Then
                    ' With bit 3 = 0, keeping no more than LegBeats beats leaves only Amount = kept ×
                    ' 100 and a zero part. Keeping more scales the part over the remaining i −
                    ' LegBeats beats.
                    If LegBeats >= KeptBeats Then
                        Amount = KeptBeats * 100
                        Mid(macro, 6, 4) = Format(Amount, "0000")
                        Mid(macro, 4, 2) = "00"
                    Else
                        Part = CInt(Math.Ceiling(Part * (KeptBeats - LegBeats) / (i - LegBeats)))
                        Mid(macro, 4, 2) = Format(Part, "00")
                    End If
                End If

                If LegLast Then
                    ' With the leg last, a cut in the part before the leg drops the leg amount to
                    ' 0. A cut inside the leg keeps the leg beats reached and no part: i 6, leg 2,
                    ' keeping 5 gives Amount (5 − 6 + 2) × 100 = 100.
                    If (i - LegBeats) >= KeptBeats Then
                        Mid(macro, 6, 4) = "0000"
                        Part = CInt(Math.Ceiling(Part * (KeptBeats - LegBeats) / (i - LegBeats)))
                        Mid(macro, 4, 2) = Format(Part, "00")
                    Else
                        Amount = (KeptBeats - i + LegBeats) * 100
                        Mid(macro, 6, 4) = Format(Amount, "0000")
                        Mid(macro, 4, 2) = "00"
                    End If
                End If
            Case Else
        End Select
        ' The last three characters are the beat count, set to the kept beats for every letter.
        Mid(macro, Len(macro) - 2, 3) = Format(KeptBeats, "000")
        Return macro

L0:
        Resume Next

    End Function

    ''' <summary>
    ''' Ends a fractionalize run: unlocks the scroll bar, parks it at the last step, clears the run
    ''' flags and redraws. A False result beeps, allows only Back and tells the user to inspect the
    ''' animation with the slider; True enables Save and the preview run.
    ''' </summary>
    Public Sub TestResult(ByVal Result As Boolean)

        On Error Resume Next
        Main.DrawScroll.Maximum = CallLen
        Main.DrawScroll.IsEnabled = True
        Exec = 0
        MLoad = False
        MRun = False
        CallBlock = False
        Main.DrawScroll.Value = CallLen
        CStep = CallLen
        Main.DrawSquare()
        Select Case Result
            Case False
                Main.VBeep(1)
                FractStatus(3)
                Msg = "Could not find End Formation."
                Msg += vbCrLf & vbCrLf & "Move the slider to examine the animation."
                Main.CallMessage(1, 2, 2, "Call Editor", "")
            Case True
                Main.VBeep(4)
                FractStatus(2)
        End Select
        IsCustom = 0

    End Sub

End Class
