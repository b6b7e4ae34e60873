' Manages voice modules and patter in the window's editor. A module is a phrase tied to two to
' five calls, stored in the Patter table with an ID above 1500; plain patter rows use IDs below
' 1500. ModuleIsSaved checks the edited module against the call labels, existing modules, patter
' and commands, then writes it through an OleDb data adapter, and AddMod calls it before starting
' a new module. Shared fields such as ModChanged, IsNewMod, IndxM, Msg and MsgCode carry the edit
' state and the reply from Main.CallMessage between these routines. Option Compare Text makes
' plain string comparisons in the file case-insensitive.
Option Compare Text

Imports System.Data.OleDb

Partial Public Class MainWindow2
    Inherits System.Windows.Window

    ''' <summary>
    ''' Returns True when nothing needed saving, the prompt returned MsgCode 3, or the save
    ''' succeeded. Returns False when the prompt returned MsgCode 1 or any check or write fails, so
    ''' callers can stop before moving to another item.
    ''' </summary>
    Private Function ModuleIsSaved() As Boolean

        ' CHECK IF A MODULE NEEDS SAVING AND ALSO IF THE MODULE NAME IS VALID

        Dim Indx As Integer
        Dim ModNme As String
        Dim TestPhr As String
        Dim ModID As Integer
        Dim CallIDs As String
        Dim PatterQuery As String

        Dim daMod As OleDbDataAdapter
        Dim daPatter As OleDbDataAdapter
        Dim daCalls As OleDbDataAdapter

        Dim dsMods As DataSet
        Dim dsPatter As DataSet
        Dim dsCalls As DataSet

        Dim PatterID As Integer

        ModuleIsSaved = True

        ModNme = ""
        TestPhr = ""
        CallIDs = ""

        dsMods = New DataSet()
        dsPatter = New DataSet()
        dsCalls = New DataSet()

        ' Until the save step, any runtime error is skipped and execution moves to the next
        ' statement, so a failed lookup or query raises nothing.
        On Error Resume Next

        ' Needs saving?

        If ModChanged = False Then
            Exit Function
        End If

        ' Check if this an existing item

        If IsNewMod = False Then
            ' For an existing module, its name and database ID come from the list entry at IndxM;
            ' ModID stays 0 for a new module.
            ModNme = CType(LstModules.Items(IndxM), MainModule.ListItem).ListItemNme
            ModID = CType(LstModules.Items(IndxM), MainModule.ListItem).ListItemID
        End If

        TestPhr = Trim(TxtMod.Text)

        ' confirm save

        If IsNewMod = True Then
            Msg = "Add '" + TestPhr + "' as new?"
        Else
            Msg = "Save '" + TestPhr + "'?"
        End If
        ' MsgCode 3 returns True without saving; MsgCode 1 returns False, so the caller stays on
        ' this module.
        Main.CallMessage(2, 13, 4, "Save Voice Module", "")
        If MsgCode = 3 Then
            Exit Function
        End If
        If MsgCode = 1 Then
            ModuleIsSaved = False
            Exit Function
        End If

        ' Check module text is at least 5 characters

        If Len(TestPhr) < 5 Then
            Msg = "A module phrase must have at least 5 characters."
            Main.CallMessage(1, 2, 2, "Save Voice Module", "")
            ModuleIsSaved = False
            Exit Function
        End If

        ' Check the patter has 2-5 calls

        With LbCall1

            ' Each call label's Tag holds a call ID. Empty or zero tags are skipped, and Indx,
            ' which starts at 0, counts the filled ones. Each ID is padded to four digits, so 12
            ' becomes "0012".
            If .Tag.ToString <> "" Then
                If CInt(.Tag) > 0 Then
                    Indx = Indx + 1
                    CallIDs = CallIDs + Format(CType(.Tag, Integer), "0000")
                End If
            End If

        End With

        With LbCall2
            If .Tag.ToString <> "" Then
                If CInt(.Tag) > 0 Then
                    Indx = Indx + 1
                    CallIDs = CallIDs + Format(CType(.Tag, Integer), "0000")
                End If
            End If
        End With
        With LbCall3
            If .Tag.ToString <> "" Then
                If CInt(.Tag) > 0 Then
                    Indx = Indx + 1
                    CallIDs = CallIDs + Format(CType(.Tag, Integer), "0000")
                End If
            End If
        End With
        With LbCall4
            If .Tag.ToString <> "" Then
                If CInt(.Tag) > 0 Then
                    Indx = Indx + 1
                    CallIDs = CallIDs + Format(CType(.Tag, Integer), "0000")
                End If
            End If
        End With
        With LbCall5
            If .Tag.ToString <> "" Then
                If CInt(.Tag) > 0 Then
                    Indx = Indx + 1
                    CallIDs = CallIDs + Format(CType(.Tag, Integer), "0000")
                End If
            End If
        End With

        ' Pads the call part to 20 digits plus "#", a fixed 21-character prefix. For example,
        ' calls 12 and 345 give "00120345" plus "000000000000#", which is 21 characters. The
        ' phrase is appended later, which is why stored module names are read with Substring(21).
        ' Only five labels exist, so more than five calls can't occur.
        Select Case Indx

            Case Is < 2

                Msg = "A module must have at least 2 calls."
                Main.CallMessage(1, 2, 2, "Save Voice Module", "")
                ModuleIsSaved = False
                Exit Function

            Case 2

                CallIDs = CallIDs + "000000000000#"

            Case 3

                CallIDs = CallIDs + "00000000#"

            Case 4

                CallIDs = CallIDs + "0000#"

            Case 5

                CallIDs = CallIDs + "#"

        End Select

        ' Check the test phrase is not the same as an existing phrase or command

        ' First check patter

        PatterQuery = "SELECT * FROM Patter " + _
                    "WHERE ID > 1500 ORDER BY ID;"

        ' Loads every module row (ID above 1500) in ID order. AddWithKey pulls the primary key so
        ' the command builder used later can generate update and insert commands, and the last row
        ' holds the highest existing ID.
        daMod = New OleDbDataAdapter(PatterQuery, Connection)
        daMod.MissingSchemaAction = MissingSchemaAction.AddWithKey
        daMod.Fill(dsMods, "Patter")

        With dsMods.Tables("Patter")

            For iCnt As Integer = 0 To .Rows.Count - 1

                ' Remembers the row index of the module being edited, so its own unchanged phrase
                ' isn't reported as a duplicate.
                If CInt(.Rows(iCnt).Item(0)) = ModID Then
                    PatterID = iCnt
                End If

                ' Compares the phrase after the 21-character call prefix with the typed phrase,
                ' ignoring case.
                If .Rows(iCnt).Item(1).ToString.ToLower.Substring(21) = TestPhr.ToLower Then

                    ' If new item is the same as an existing item
                    ' or if the changed module is the same as an existing module.

                    If IsNewMod = True Or iCnt <> PatterID Then
                        Msg = "This phrase already exists as a module."
                        Main.CallMessage(1, 2, 2, "Save Voice Module", "")
                        ModuleIsSaved = False
                        Exit Function
                    End If

                End If

            Next iCnt

        End With

        ' Check patter dataset agains the module phrase

        PatterQuery = "SELECT * FROM Patter " + _
                    "WHERE ID > 0 AND ID < 1500 " + _
                    "ORDER BY ID;"

        ' Plain patter rows have IDs between 0 and 1500, exclusive. Their whole Name column is the
        ' phrase, so no prefix is stripped.
        daPatter = New OleDbDataAdapter(PatterQuery, Connection)
        daPatter.MissingSchemaAction = MissingSchemaAction.AddWithKey
        daPatter.Fill(dsPatter, "Patter")

        With dsPatter.Tables("Patter")

            For iCnt As Integer = 0 To .Rows.Count - 1

                If .Rows(iCnt).Item(1).ToString.ToLower = TestPhr.ToLower Then

                    Msg = "This phrase already exists as patter."
                    Main.CallMessage(1, 2, 2, "Save Voice Module", "")
                    ModuleIsSaved = False
                    Exit Function

                End If

            Next iCnt

        End With

        ' Check commands

        SetCmdQuery(0)
        ' SetCmdQuery(0) fills CmdQuery, and columns 2 through 8 of each command row are each
        ' compared with the phrase.
        daCalls = New OleDbDataAdapter(CmdQuery, Connection)
        daCalls.Fill(dsCalls, "Calls")

        With dsCalls.Tables("Calls")

            For iCnt As Integer = 0 To .Rows.Count - 1

                For jCnt As Integer = 2 To 8

                    If .Rows(iCnt).Item(jCnt).ToString.ToLower = TestPhr.ToLower Then
                        Msg = "This phrase already exists as a command."
                        Main.CallMessage(1, 2, 2, "Save Voice Module", "")
                        ModuleIsSaved = False
                        Exit Function
                    End If

                Next jCnt

            Next iCnt

        End With

        ' Complete the unique module ID

        CallIDs = CallIDs + TestPhr

        ' Save the module

        On Error GoTo Errorhandler

        ' From here, errors jump to Errorhandler, so a failed database write reports "Could not
        ' save module" and returns False instead of continuing silently.
        Select Case IsNewMod

            Case False

                ' Save the changed module

                dsMods.Tables("Patter").Rows(PatterID).Item(1) = CallIDs
                ' An edited module overwrites column 1 of its own row with the new prefix and
                ' phrase. The command builder supplies the update command for daMod.
                Dim PatterUpdt As New OleDbCommandBuilder(daMod)
                daMod.Update(dsMods, "Patter")

            Case True

                ' Save the new module

                Dim NewModID As Integer
                ' The new ID is one above the highest loaded module ID, starting at 1501 when no
                ' modules exist. The limit check lets the highest ID reach 1700: a last ID of 1699
                ' saves as 1700, while a last ID of 1700 is refused.
                If dsMods.Tables("Patter").Rows.Count > 0 Then
                    NewModID = CInt(dsMods.Tables("Patter").Rows(dsMods.Tables("Patter").Rows.Count - 1).Item(0))
                Else
                    NewModID = 1500
                End If
                If NewModID < 1500 Then NewModID = 1500
                If NewModID > 1699 Then
                    Msg = "Too many modules to save."
                    Main.CallMessage(1, 2, 2, "Save Voice Module", "")
                    ModuleIsSaved = False
                    Exit Function
                End If

                ' Update the patter table

                Dim PatterUpdt As New OleDbCommandBuilder(daMod)
                Dim CallRow As DataRow = dsMods.Tables("Patter").NewRow
                CallRow.Item("ID") = NewModID + 1
                CallRow.Item("Name") = CallIDs
                dsMods.Tables("Patter").Rows.Add(CallRow)
                daMod.Update(dsMods, "Patter")

        End Select

        ' After a successful save, clears the changed flag, reloads the module list, marks the
        ' voice as changed and enables the update button before emptying the edit fields.
        SaveFlag(False)
        ListModules()
        VoiceChanged = True
        BtUpdate.IsEnabled = True
        ClearModFields()

        Exit Function

Errorhandler:

        Msg = "Could not save module."
        Main.CallMessage(1, 2, 2, "Save Voice Module", "")
        ModuleIsSaved = False

    End Function

    ''' <summary>
    ''' The module ID comes from BtTestMod's Tag. The row is fetched by that ID and deleted only
    ''' when exactly one row matches and the user confirms; MsgCode 3 aborts. The list is reloaded
    ''' even when the delete fails.
    ''' </summary>
    Private Sub DeleteModule()

        ' Delete a voice module

        Dim DelModID As Integer
        Dim daPatter As OleDbDataAdapter
        Dim dsPatter As DataSet
        Dim DelQuery As String
        Dim CmdBuild As OleDbCommandBuilder

        dsPatter = New DataSet()

        DelModID = CInt(BtTestMod.Tag.ToString)

        DelQuery = "SELECT * FROM Patter " + _
                    "WHERE ID=" + CStr(DelModID) + ";"

        daPatter = New OleDbDataAdapter(DelQuery, Connection)
        daPatter.MissingSchemaAction = MissingSchemaAction.AddWithKey
        daPatter.Fill(dsPatter, "Patter")

        If dsPatter.Tables("Patter").Rows.Count = 1 Then

            ' The confirmation shows the phrase without its 21-character call prefix.
            Msg = "Delete '" + dsPatter.Tables("Patter").Rows(0).Item(1).ToString.Substring(21) + "' ?"
            Main.CallMessage(2, 12, 3, "Delete Voice Module", "")
            If MsgCode = 3 Then Exit Sub

            Try

                CmdBuild = New OleDbCommandBuilder(daPatter)
                dsPatter.Tables("Patter").Rows(0).Delete()
                daPatter.Update(dsPatter, "Patter")

            Catch ex As Exception

                Msg = "Could not delete voice module"
                Main.CallMessage(1, 2, 2, "Delete Voice Module", "")

            End Try

            ListModules()

        End If

    End Sub

    ''' <summary>
    ''' Switches the editor between modes, but only when SaveOK allows it. Mode 0 hides both grids
    ''' and clears the text box, 1 edits modules and 2 edits patter. VoiceModule.ModEdit keeps the
    ''' mode for the key and add handlers.
    ''' </summary>
    Private Sub EditMods(ByVal Mode As Integer)

        ' Select Mod screen

        On Error Resume Next

        If SaveOK() = False Then Exit Sub

        VoiceModule.ModEdit = Mode

        Select Case Mode

            Case 0

                GrdModules.Visibility = System.Windows.Visibility.Hidden
                GrdPatter.Visibility = System.Windows.Visibility.Hidden
                VoiceModule.ModEdit = 0
                TxtMod.Background = System.Windows.Media.Brushes.White
                TxtMod.Text = ""

            Case 1

                GrdModules.Visibility = System.Windows.Visibility.Visible
                GrdPatter.Visibility = System.Windows.Visibility.Hidden
                BtTestMod.Visibility = System.Windows.Visibility.Visible
                BtClearMod.Visibility = System.Windows.Visibility.Visible
                ChkAZ.Visibility = System.Windows.Visibility.Hidden
                ' With the 21-character call prefix added on save, a 79-character phrase is stored
                ' as 100 characters, the same limit set for patter in mode 2.
                TxtMod.MaxLength = 79

                ListModCommands()

            Case 2

                GrdModules.Visibility = System.Windows.Visibility.Visible
                GrdPatter.Visibility = System.Windows.Visibility.Visible
                BtTestMod.Visibility = System.Windows.Visibility.Hidden
                BtClearMod.Visibility = System.Windows.Visibility.Hidden
                ChkAZ.Visibility = System.Windows.Visibility.Visible
                TxtMod.MaxLength = 100

        End Select

    End Sub

    Private Sub TxtMod_TextChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles TxtMod.TextChanged

        ' Determine if the item has been changed

        On Error Resume Next

        ' While IsBlocked is set, text changes don't mark the item as needing a save.
        If IsBlocked = True Then Exit Sub

        SaveFlag(True)

    End Sub

    Private Sub TxtMod_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles TxtMod.KeyDown

        ' Capture Escape key to delete items

        If e.Key = System.Windows.Input.Key.Escape Then 'Check to see if the pressed button is the escape key

            ' In patter mode, Escape does one of three things: it adds the text as new patter when
            ' nothing is selected, deletes the selected patter when the box is empty, or saves the
            ' text over the selected patter. In module mode it does nothing.
            Select Case VoiceModule.ModEdit

                Case 2

                    Dim Indx As Integer = LstPatter.SelectedIndex

                    If Indx = -1 Then

                        If TxtMod.Text <> "" Then Result = SavePatter(True, True)

                    Else

                        If TxtMod.Text = "" Then
                            DeletePatter()

                        Else
                            Result = SavePatter(False, False)


                        End If

                    End If

                Case 1

            End Select

        End If

    End Sub

    ''' <summary>
    ''' Starts a new item. In module mode, the current module must first pass ModuleIsSaved; then
    ''' the fields are cleared and highlighted, and IsNewMod is set. In patter mode, the text is
    ''' saved as new patter, and a Result of 1 stops before the test button's Tag is cleared.
    ''' </summary>
    Private Sub AddMod()

        On Error Resume Next

        Select Case VoiceModule.ModEdit

            Case 1

                ' Save new module

                If ModuleIsSaved() = False Then Exit Sub
                ClearModFields()
                TxtMod.Background = System.Windows.Media.Brushes.LightYellow
                IsNewMod = True
                SaveFlag(True)

            Case 2

                ' Save new patter

                Result = SavePatter(True, True)
                If Result = 1 Then Exit Sub
                BtTestMod.Tag = ""
                SaveFlag(True)

        End Select

    End Sub

End Class
