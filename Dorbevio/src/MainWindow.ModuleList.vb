Imports System.Security
Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Rebuilds LstModules from the Modules or HexModules table. Type 0 applies the user's
    ''' group checkboxes, and types 1, 24, 5 and 6 pick the auto-mode groups. Rows are also
    ''' classified and written back to the database while they are scanned.
    ''' </summary>
    Private Sub ModLoad(ByVal type As Integer)
        Dim ModCode As String = ""

        Dim UseCode As String = ""
        Dim ModDisp As String = ""
        Dim ModName As String = ""
        Dim ModPos As String = ""
        Dim DescList As New List(Of String)
        Dim ModStr As String = ""
        Dim Mdb As New DataSet
        Dim Mdc As OleDbDataAdapter
        Dim ModCtlCode As Integer
        Dim CodeGroup As Integer
        Dim ModID As Integer
        Dim FormNum As Integer
        Dim Temp As Integer
        Dim Temp2 As Integer
        Dim TempNum As Integer
        Dim LayerCode As Integer
        Dim Last As Boolean
        Dim CallID As Integer
        Dim HadOpt As Boolean
        Dim Inc As Boolean = True
        Dim Yes As Boolean
        Dim SubStr As Integer

        ' Load custom modules list based on arrangement.

        On Error GoTo ErrProc

        ' Before the window has loaded, only the connection string is set and the list is left
        ' as it is.
        If WinLoaded = False Then
            ' Must set connection on startup when loading the list
            Connection.ConnectionString = dbProvider & dbSource
            Exit Sub
        End If

        ' IsLoad makes LstModules_SelectionChanged return at once, so clearing the list does
        ' not load a preview.
        IsLoad = True
        LstModules.Items.Clear()
        IsLoad = False

        SetModItems()


        Select Case type
            ' Type 0: Custom List
            Case 0
                ' Setting the index can raise LstRoutine_SelectionChanged before this list is
                ' built.
                If LstRoutine.SelectedIndex = -1 Then
                    LstRoutine.SelectedIndex = 2
                End If

                ' -1 selects the square table and SquForm, and any positive value shows an
                ' empty list. Other values use the hex table and HexForm.
                If HexMode = -1 Then
                    FormNum = SquForm

                    If OptModCustom.IsChecked = True Then
                        ' IDs from -99 to 0 never appear in this list.
                        ModStr = "SELECT * FROM Modules WHERE ModID > 0 "
                    Else
                        ModStr = "SELECT * FROM Modules WHERE ModID < -99 "
                    End If
                ElseIf HexMode > 0 Then
                    LstModules.Items.Clear()
                    Exit Sub
                Else
                    FormNum = HexForm

                    If OptModCustom.IsChecked = True Then
                        ModStr = "SELECT * FROM HexModules WHERE ModID > 0 "
                    Else
                        ModStr = "SELECT * FROM HexModules WHERE ModID < -99 "
                    End If
                End If

                ' Apply filters

                If ChkModGen.IsChecked = True Then
                    ' General overrides every other group checkbox.
                    ModStr = ModStr & "AND MGroup=0;"
                Else
                    ' Formation 2 can only list groups 1, 4 and 6 (or above 8), and Option and
                    ' Update remove 6 and 1. Other formations can only list 2, 4 and 5,
                    ' toggled by Zero, Conv and Out.
                    If FormNum = 2 Then
                        ' Optional
                        If ChkModOp.IsChecked = False Then
                            ModStr = ModStr & "AND NOT MGroup=6 "
                        End If

                        ' Updates
                        If ChkModUp.IsChecked = False Then
                            ModStr = ModStr & "AND NOT MGroup=1 "
                        End If

                        ModStr = ModStr & "AND NOT MGRoup=0 AND NOT MGRoup=2 AND NOT MGRoup=3 AND NOT MGRoup=5 AND NOT MGRoup=7 AND NOT MGRoup=8;"
                    Else
                        If ChkModZero.IsChecked = False Then
                            ModStr = ModStr & "AND NOT MGroup=2 "
                        End If

                        If ChkModConv.IsChecked = False Then
                            ModStr = ModStr & "AND NOT MGroup=4 "
                        End If

                        If ChkModOut.IsChecked = False Then
                            ModStr = ModStr & "AND NOT MGroup=5 "
                        End If

                        ModStr = ModStr & "AND NOT MGroup=0 AND NOT MGroup=1 AND NOT MGroup=3 AND NOT MGroup=6 AND NOT MGroup=7 AND NOT MGRoup=8;"
                    End If
                End If

                ' Type 1: Auto-Music/Ending
            Case Else
                FormNum = SquForm
                ' Temp has not been assigned yet and is 0, so the text reads "CGroup <= 40".
                ModStr = "SELECT * FROM Modules WHERE CGroup <= 4" & Temp

                ' An ID filter applies only when exactly one of Sample and Custom is ticked.
                ' With both or neither ticked, every ID passes.
                If (AutoMode > 0) And (AutoModSamp.IsChecked = True) And (AutoModCust.IsChecked = False) Then
                    ModStr = ModStr & " AND ModID < -99 "
                End If

                If (AutoMode > 0) And (AutoModCust.IsChecked = True) And (AutoModSamp.IsChecked = False) Then
                    ModStr = ModStr & " AND ModID > 0 "
                End If

                ' Type 24 takes groups 2 and 4. A type outside 1, 24, 5 and 6 adds no group
                ' filter.
                Select Case type
                    Case 1
                        ModStr = ModStr & " AND MGroup = 1;"

                    Case 24
                        ModStr = ModStr & " AND MGroup > 1 AND MGroup < 5 AND NOT MGroup = 3;"

                    Case 5
                        ModStr = ModStr & " AND MGroup = 5;"


                    Case 6
                        ModStr = ModStr & " AND MGroup = 6;"

                End Select


        End Select

        Mdc = New OleDbDataAdapter(ModStr, Connection)
        Mdc.Fill(Mdb, "Mods")

        If (RotB = 1) And (RotG = 1) Then
            Last = True
        End If

        For Temp = 0 To Mdb.Tables("Mods").Rows.Count - 1
            ' Loop through each module to see if we can add it
            ModCode = Mdb.Tables("Mods").Rows(Temp)(4).ToString

            ' Every M marker must have "." four characters on and no "C" nineteen characters
            ' on. One failing marker drops the whole module. The final 37 characters are never
            ' scanned as marker starts.
            For SubStr = 1 To Len(ModCode) - 37
                If Mid(ModCode, SubStr, 1) = "M" Then
                    If (Not Mid(ModCode, SubStr + 4, 1) = ".") Or (Mid(ModCode, SubStr + 19, 1) = "C") Then
                        GoTo NextMod
                    End If
                End If
            Next

            ModCtlCode = Mdb.Tables("Mods").Rows(Temp)(3)
            CodeGroup = Mdb.Tables("Mods").Rows(Temp)(2)

            ' Check if any parts have reached a group index level above the highest used,
            ' if so prevent the module from being added

            TempNum = 1

            For SubStr = 1 To Len(ModCode) - 37
                If Mid(ModCode, SubStr, 1) = "M" Then
                    If Not Mid(ModCode, SubStr + 4, 1) = "W" Then
                        CallID = CInt(Mid(ModCode, SubStr + 1, 3))

                        If CallArray(CallID).CGroup > TempNum Then
                            TempNum = CallArray(CallID).CGroup
                        End If
                    End If
                End If
            Next

            ' CallGroups holds one flag per group level, and the highest CGroup among the
            ' module's calls picks the flag. A level past the end of the string reads as empty
            ' and rejects the module.
            If Not Mid(CallGroups, TempNum, 1) = "1" Then
                GoTo NextMod
            End If

            Yes = False
            HadOpt = False
            ModPos = ""

            ModID = Mdb.Tables("Mods").Rows(Temp)(0)

            If HexMode = -1 Then
                ' Skip formation match
            Else
                ' Hex mode
                If Not CInt(Mid(ModCode, 6, 3)) = HexForm Then
                    GoTo NextMod
                End If
            End If

            ModDisp = Mdb.Tables("Mods").Rows(Temp)(8).ToString

            If (ModDisp = "") Then
                If ModCtlCode = 2 Then
                    ' Optional modifier with no marked positions
                    HadOpt = True
                End If
            End If

            ' LayerCode is reset per row, so a null column 7 reads as 0.
            LayerCode = 0
            If Not IsDBNull(Mdb.Tables("Mods").Rows(Temp)(7)) Then
                LayerCode = CInt(Mdb.Tables("Mods").Rows(Temp)(7))
            End If

            ' Codes 4 and 5 are the results stored below. A row is therefore classified on its
            ' first load, and after that only an unmarked optional modifier is recomputed.
            If LayerCode < 3 Or HadOpt = True Then

                For SubStr = 1 To Len(ModCode) - 37

                    If Mid(ModCode, SubStr, 1) = "M" Then

                        If Not Mid(ModCode, SubStr + 4, 1) = "W" Then

                            ' Formation additions:
                            ' 1.  If module sets an array value greater than zero add it
                            ' 2.  If the module is swappable add it

                            If Yes = False Then
                                ' A "5" or "6" ten characters after the marker, or a call
                                ' whose Gen is above 0, marks the module as layered out.
                                ' Markers numbered 900 or more skip the Gen test.
                                If Mid(ModCode, SubStr + 10, 1) = "5" Or Mid(ModCode, SubStr + 10, 1) = "6" Then
                                    Yes = True
                                End If

                                CallID = CInt(Mid(ModCode, SubStr + 1, 3))

                                ' MOs do not set a particular array value
                                If CallID < 900 Then
                                    If CallArray(CallID).Gen > 0 Then
                                        Yes = True
                                    End If
                                End If
                            End If

                        End If

                        If HadOpt = True Then
                            ' Add it to the mod preview if the module is freeform

                            Select Case Mid(ModCode, SubStr + 4, 1)
                                Case "."
                                    ' ModPos gets four characters per marker: three formation
                                    ' digits and one arrangement digit, or four spaces. For
                                    ' example, "00210032" lists formation 2 arrangement 1 and
                                    ' formation 3 arrangement 2.
                                    ModPos = ModPos & Mid(ModCode, SubStr + 5, 4)

                                Case Else
                                    ModPos = ModPos + Space(4)
                            End Select
                        End If
                    End If
                Next


                ' Yes is set once for each module, no matter
                ' how many arcs/rotates/amps

                ' Store code 4 (regular) or code 5 (layered out) with the module

                Dim CmBuild2 As New OleDbCommandBuilder(Mdc)


                Select Case Yes
                    Case False
                        Mdb.Tables("Mods").Rows(Temp)(7) = 4

                    Case True
                        Mdb.Tables("Mods").Rows(Temp)(7) = 5

                End Select


                Select Case ModPos
                    Case ""
                        Mdb.Tables("Mods").Rows(Temp)(8) = ""

                    Case Else
                        ' Sixty characters keep the first 15 entries.
                        If Len(ModPos) > 60 Then
                            ModPos = Mid(ModPos, 1, 60)
                        End If

                        Mdb.Tables("Mods").Rows(Temp)(8) = ModPos
                End Select

                ' The command builder derives the UPDATE from the SELECT * text, so the table
                ' key must be among the returned columns. Each pass writes the classification
                ' back.
                Mdc.Update(Mdb, "Mods")

            End If

            ' Modules marked code 5 are layered out

            If IsDBNull(Mdb.Tables("Mods").Rows(Temp)(7)) = False Then
                ' A stored 5 counts even when the row was not reclassified on this pass.
                If CInt(Mdb.Tables("Mods").Rows(Temp)(7)) = 5 Then
                    Yes = True
                End If
            End If


            ' Layered out modules are only shown for the first arrangement

            If Yes = True Then
                If Not SelArr = 1 Then
                    GoTo NextMod
                End If
            End If

            ' Arrangement of the module

            Temp2 = CInt(Mid(ModCode, 9, 1)) - 1

            If ModCtlCode = 1 And Yes = True And Not SelArr = 1 Then
                GoTo NextMod
            End If

            ' Modules for another formation are only kept if they list the current one

            If Not CInt(Mid(ModCode, 6, 3)) = FormNum Then
                ' A code-2 module for another formation survives only when the routine
                ' selection is past index 2 and its position list names the current formation.
                If ModCtlCode = 2 Then
                    If LstRoutine.SelectedIndex > 2 Or LstRoutine.Items.Count < -4 Then
                        ModPos = Mdb.Tables("Mods").Rows(Temp)(8).ToString
                        For SubStr = 1 To Len(ModPos) Step 4
                            If CInt(Mid(ModPos, SubStr, 3)) = FormNum Then
                                Temp2 = CInt(Mid(ModPos, SubStr + 3, 1)) - 1

                                If Yes = True And Not Temp2 = SelArr Then
                                    GoTo NextMod
                                End If

                                If ModCtlCode = 2 Then GoTo SkipMod
                            End If
                        Next
                    End If
                End If

                GoTo NextMod

SkipMod:

                Select Case ModCtlCode
                    Case 5
                        UseCode = CStr(RotB) & CStr(RotG) & CStr(BPlace) & CStr(GPlace)

                        If Not Mid(ModCode, 13, 4) = UseCode Then
                            GoTo NextMod
                        End If

                    Case Else
                        ' Legacy (Code attached to formation)
                        If Yes = True And Not Temp2 = SelArr Then
                            GoTo NextMod
                        End If

                End Select
            End If

            ' Names must fit in 40 characters, because PadRight does not shorten longer ones
            ' and the fixed offsets used when filling the list box would misread the code and
            ' ID. Example: "Swing" + 35 spaces + "02" + "150".
            ModName = Mdb.Tables("Mods").Rows(Temp)(1).ToString

            ' Create a string array entry for input into listbox
            ' ModName is padded to 40 spaces, then has the modctrl code added to it (2 characters)
            ' And finally we add the ModID (hidden)
            DescList.Add(ModName.PadRight(40) & Format(ModCtlCode, "00") & ModID)

NextMod:
        Next


        ' Load DescList array into main list box

        IsLoad = True

        Select Case DescList.Count
            Case 0
                ' Placeholder rows carry ID 0.
                LstModules.Items.Add(New ListItem(0, "", "No modules available for"))
                LstModules.Items.Add(New ListItem(0, "", "this formation/arrangement"))

            Case Else
                ' The sort compares whole strings, so entries order by name first.
                DescList.Sort()

                For Temp = 0 To DescList.Count - 1
                    ' Characters 1-40 give the name, 41-42 the control code, and 43 onward the
                    ' ModID.
                    LstModules.Items.Add(New ListItem(CInt(Mid(DescList(Temp), 43)), Mid(DescList(Temp), 41, 2), Trim(Mid(DescList(Temp), 1, 40))))
                Next
        End Select

        IsLoad = False

        Exit Sub

ErrProc:
        ' Any run-time error resumes at the following statement, so one failing row or query
        ' does not stop the rest of the load.
        Resume Next
    End Sub

    ''' <summary>
    ''' Rebuilds the preview for the chosen module and colours Add and Insert. Runs on every
    ''' selection change except while ModLoad repopulates the list.
    ''' </summary>
    Private Sub LstModules_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles LstModules.SelectionChanged
        Dim ModPos As String = ""
        Dim ModSet As New DataSet
        Dim Ada As OleDbDataAdapter
        Dim ModStr As String
        Dim ModCtrl As Integer
        Dim ModStrT As String
        Dim ModID As Integer
        Dim TempNum As Integer

        Dim Temp As Integer
        Dim Temp2 As Integer
        Dim Temp3 As Integer
        Dim CustOK As Boolean = False
        Dim AutoCustOK As Boolean = False

        Dim PreMod As String = ""
        Dim Num As Integer

        On Error Resume Next

        If IsLoad = True Then Exit Sub

        ' Load module info into variables, load mod preview, and update arrangement options

        SetModItems()

        Temp = SquForm

        AutoCustOK = False

        ' The Swap box is read here before it is unchecked further down, so a tick applies to
        ' one selection only.
        If HexMode = -1 And Temp = 2 Then
            If ChkModSwap.IsChecked = True And ChkModSwap.Visibility = Windows.Visibility.Visible Then
                AutoCustOK = True
            End If
        End If

        LstModPreview.Tag = ""
        LstModPreview.Background = Brushes.AliceBlue


        ModID = CType(LstModules.SelectedItem, ListItem).ListItemID

        If HexMode = -1 Then
            ModStrT = "SELECT * FROM Modules WHERE ModID="
        Else
            ModStrT = "SELECT * FROM HexModules WHERE ModID="
        End If

        ModStr = ModStrT & ModID & ";"
        Ada = New OleDbDataAdapter(ModStr, Connection)
        Ada.Fill(ModSet, "Mods")

        ModCtrl = ModSet.Tables("Mods").Rows(0)(3)


        ' If the selected module is a formation module, setup the preview
        ' differently.

        If HexMode = -1 Then
            If ModCtrl = 2 Then
                ' Column 8 is the four-character position list stored by ModLoad. Its first
                ' entry is the module's own formation, so the search for the current one
                ' starts at character 5.
                PreMod = ModSet.Tables("Mods").Rows(0)(8).ToString

                If Not PreMod = "" Then
                    If Not CInt(Mid(PreMod, 1, 3)) = Temp Then
                        ' Formation base pattern is not the current formation

                        For Temp2 = 5 To Len(PreMod) Step 4
                            If CInt(Mid(PreMod, Temp2, 3)) = Temp Then
                                ' Entry index from the start character: 5 gives 1, 9 gives 2.
                                Temp3 = (Temp2 - 1) / 4

                                ' Create a listmod list to compare to
                                ListMod(ModID, False)

                                ' The parts are replayed from after entry Temp3 and then wrap
                                ' back to entry 2, so the sequence begins at the current
                                ' formation. With 8 items and Temp3 of 2, the passes cover 3
                                ' to 5 and then 2 to 3. The last part of the first pass keeps
                                ' entry 1's first 11 characters, and the last part of the
                                ' second pass gets "000" in place of its first three.
                                For Num = Temp3 + 1 To ModList.Count - 3
                                    Select Case Num
                                        Case ModList.Count - 3
                                            PreMod = Mid(ModList(1).ListItemTag.ToString, 1, 11) & Mid(ModList(Num).ListItemTag.ToString, 12)

                                        Case Else
                                            PreMod = ModList(Num).ListItemTag.ToString
                                    End Select

                                    ' Each part must be 18 characters with "." at position 4.
                                    ' One bad part abandons the reordering and falls back to
                                    ' the plain listing.
                                    If Not Len(PreMod) = 18 Or Not Mid(PreMod, 4, 1) = "." Then
                                        ' As soon as there's an error, jump to the ModListing code
                                        CustOK = False

                                        GoTo DoMods

                                    Else
                                        ModPos = ModPos & "M" & PreMod
                                    End If
                                Next

                                For Num = 2 To Temp3 + 1
                                    Select Case Num
                                        Case Temp3 + 1
                                            PreMod = "000" & Mid(ModList(Num).ListItemTag.ToString, 4)
                                        Case Else
                                            PreMod = ModList(Num).ListItemTag.ToString
                                    End Select

                                    If Not Len(PreMod) = 18 Or Not Mid(PreMod, 4, 1) = "." Then
                                        ' As soon as there's an error, jump to the ModListing code
                                        CustOK = False

                                        GoTo DoMods
                                    Else
                                        ModPos = ModPos & "M" & PreMod
                                    End If

                                Next

                                ' The tag holds the reordered code as "M" plus 18 characters
                                ' per part. CustOK then passes Nothing to ListMod instead of
                                ' the ID.
                                LstModPreview.Tag = ModPos
                                LstModPreview.Background = Brushes.AliceBlue
                                CustOK = True

                                GoTo DoMods
                            End If
                        Next

                        ' Prevent selecting advanced customs if the original formation
                        ' was changed.
                        Exit Sub

                    End If
                End If
            End If
        End If

DoMods:
        If HexMode = -1 Then
            If CustOK = False Then

                ListMod(ModID, AutoCustOK)
            Else
                ' The mod list preview contains the exact match for the module selected

                ListMod(Nothing, AutoCustOK)
            End If
        Else
            HexListMod(ModID)
        End If

        ' The Swap box is shown only for formation 2 and is cleared on every selection.
        If Temp = 2 Then
            ChkModSwap.Visibility = Windows.Visibility.Visible
            ChkModSwap.IsChecked = False
        Else
            ChkModSwap.Visibility = Windows.Visibility.Hidden
        End If


        ' Set the add and insert button colours


        If LstRoutine.Items.Count < 3 Or LstRoutine.SelectedIndex = 2 Then
            ' Normal selection - No previous modifier (add only)

            BtModAppend.Background = ColGreen.Background
            ' With fewer than three routine items, or with index 2 selected, only Add is
            ' offered.
            BtModInsert.Background = Brushes.LightGray
        Else
            ' Enable both options (Condition to disable insert)

            BtModAppend.Background = ColGreen.Background
            BtModInsert.Background = ColGreen.Background

            ' Normal formation and at least 2 modifiers

            If ModCtrl = 2 Then

                ' GrdModules.Tag must hold an integer position.
                TempNum = CInt(GrdModules.Tag.ToString)

                ' With 10 routine items and an empty tag on the second-to-last item, Insert is
                ' greyed when the position is above 6. Otherwise it is greyed when the
                ' position is 9 or more.
                If CType(LstRoutine.Items(LstRoutine.Items.Count - 2), ListItem).ListItemTag.ToString = "" Then

                    If TempNum > LstRoutine.Items.Count - 4 Then
                        BtModInsert.Background = Brushes.LightGray
                        Exit Sub
                    End If

                Else
                    If TempNum >= LstRoutine.Items.Count - 1 Then
                        BtModInsert.Background = Brushes.LightGray
                        Exit Sub
                    End If
                End If


                If CheckIfNormal(TempNum) = False Then
                    BtModInsert.Background = Brushes.LightGray
                End If
            End If
        End If


    End Sub

End Class
