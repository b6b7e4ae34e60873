' Reads every row of the Calls table into CallArray, indexed by CallID, and from the same pass
' fills the action and window-command list boxes and the sorted LongList of spoken phrases. It
' then fills the grid labels and ShortList from the finished array, so those two steps must run
' after the load. The rest handles hover tooltips and clicks on the extra-calls list, and
' switching, checking and clearing the My Calls and My Forms lists. The shared IsLoad flag is set
' while code changes controls itself, so the handlers it would fire return at once. A LightSalmon
' BtMySave background makes these handlers call MySaveList before they switch lists.
Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports Microsoft.Win32
Imports System.Globalization
Imports System.Speech.Synthesis
Imports System.Windows.Markup
Imports System.Windows.Media.Animation
Imports System.Windows.Media

Partial Public Class MainWindow
    Inherits Window

    '---------------------------------------------------------------------------------
    '                                       Calls
    '---------------------------------------------------------------------------------

    Private Sub LstExtra_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles LstExtra.MouseMove
        ' Clearing the tooltip first means that moving off every item leaves no tooltip; the loop
        ' then shows the tag of the first container under the mouse.
        On Error Resume Next
        Dim L As Integer
        Dim lbi As ListBoxItem

        LstExtra.ToolTip = ""
        LstExtra.Refresh()
        For L = 0 To LstExtra.Items.Count - 1
            ' ContainerFromIndex returns Nothing for items that have no generated container, so
            ' those items are skipped.
            lbi = LstExtra.ItemContainerGenerator.ContainerFromIndex(L)
            If Not IsNothing(lbi) Then
                If lbi.IsMouseOver Then
                    ' Msg is a shared field, so the hovered tag is also left in it for other code.
                    Msg = CType(LstExtra.Items(L), ListItem).ListItemTag.ToString
                    LstExtra.ToolTip = Msg
                    Exit Sub
                End If
            End If
        Next L
    End Sub

    Private Sub LstExtra_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles LstExtra.SelectionChanged
        On Error Resume Next
        Dim ID As Integer

        ' Resetting SelectedIndex to -1 at the end fires this handler again, and this guard ends
        ' that second call, so the list acts as a one-shot button.
        If LstExtra.SelectedIndex = -1 Then Exit Sub
        If Not ReadyToCall(True) Then Exit Sub
        ID = CType(LstExtra.SelectedItem, ListItem).ListItemID
        ' Recorded so that UnMarkLastLab knows to clear this list rather than a grid label.
        LastLab = "EXTRA"
        ' Chat 0 only adds to the stack, 1 does both, and 2 or more only sends; the message is
        ' "CC" plus the ID padded to seven digits, e.g. 42 gives "CC0000042".
        If Chat < 2 Then AddToStack(ID, CType(LstExtra.SelectedItem, ListItem).ListItemTag.ToString)
        If Chat > 0 Then ChatSend("CC" & Format(ID, "0000000"))
        LstExtra.SelectedIndex = -1
    End Sub

    Private Sub UnMarkLastLab()
        On Error Resume Next
        ' Values other than the two list names are label names in GrdMain; if FindName finds
        ' nothing, On Error Resume Next skips the recolour.
        If LastLab = "" Then Exit Sub
        Select Case LastLab
            Case "EXTRA"
                LstExtra.SelectedIndex = -1
                LstExtra.ToolTip = ""
            Case "CUSTOM"
                LstCustom.SelectedIndex = -1
                LstCustom.ToolTip = ""
            Case Else
                Dim LLab As Label = GrdMain.FindName(LastLab)
                LLab.Foreground = Brushes.Black
        End Select
    End Sub
    Public Sub LoadCallArray()
        Dim Ti As Integer, ColNum As Integer, Crow As Integer, qstr As String, L As Integer, y As Integer, selstr As String
        Dim ds As New DataSet, tstr As String = ""
        Dim Adapter As OleDbDataAdapter
        'rem  open and load Calls array and Listboxes
        On Error GoTo E0
        ' The column order here fixes the Item indexes below: 0 CallID, 1 CGroup, 2 Short, 3 Name,
        ' 4 Var, 5 Beats, 6 Spk, 7 SpkCheck, 8 Voice1, 9 Hex, 10 HexZ, 11 Key, 12 Gen, 13 Flow, 14
        ' to 18 Voice2 to Voice6, 19 Standard.
        qstr = "SELECT CallID, CGroup, Short, Name, Var, Beats, Spk, SpkCheck, Voice1, Hex, HexZ, Key, Gen, Flow, Voice2, Voice3, Voice4, Voice5, Voice6, Standard FROM Calls ORDER BY CallID ASC;"
        Adapter = New OleDbDataAdapter(qstr, Connection)
        Adapter.Fill(ds, "Calls")
        CallArray.Clear()
        LstActs.Items.Clear()
        LstWinCmds.Items.Clear()
        LstWinCmds.Items.Add(New ListItem(0, "", "WINDOW VOICE COMMANDS"))
        LstWinCmds.Items.Add(New ListItem(0, "", Space(30) & "-Close-"))
        LongList.Clear()

        ' Because rows come in ascending CallID order, the last row holds the largest ID, and the
        ' array gets that many plus one entries so that CallArray(CallID) indexes directly; e.g. a
        ' largest ID of 1325 gives 1326 entries, and unused IDs stay as new CallInfo objects.
        y = CType(ds.Tables("Calls").Rows(ds.Tables("Calls").Rows.Count - 1).Item(0), Integer)
        For L = 0 To y
            CallArray.Add(New CallInfo)
        Next L
        For L = 0 To ds.Tables("Calls").Rows.Count - 1

            ' With HexMode equal to True, rows whose Hex column is 2 are dropped before any field
            ' is stored.
            If HexMode = True And CType(ds.Tables("Calls").Rows(L).Item(9), Integer) = 2 Then Continue For
            Crow = CType(ds.Tables("Calls").Rows(L).Item(0), Integer)
            Ti = CType(ds.Tables("Calls").Rows(L).Item(1), Integer)
            ' When ChkOldProg is checked, the listed IDs get group 1 or 3 in place of the stored
            ' group, and that changed group drives the labels, lists and ShortList.
            If ChkOldProg.IsChecked = True Then
                Select Case Crow
                    Case 47, 49, 50, 63 To 65, 97 To 100, 105, 109, 134, 185, 205, 338, 448, 521
                        Ti = 1
                    Case 340, 344, 348, 564
                        Ti = 1
                    Case 39, 61, 62, 122 To 129, 369, 368, 370, 371, 424, 425, 455, 563, 565
                        Ti = 1
                    Case 78, 184, 187, 213, 232, 247
                        Ti = 3
                    Case 417
                        Ti = 3
                    Case 191 To 193, 240, 243 To 246
                        Ti = 3
                End Select
            End If
            CallArray(Crow).CallID = Crow 'CallID
            CallArray(Crow).CGroup = Ti '   CGroup - Initialise with stored call grouping - zero is uninitialised
            CallArray(Crow).Program = CType(ds.Tables("Calls").Rows(L).Item(4), Integer) '   Program
            CallArray(Crow).ShortName = ds.Tables("Calls").Rows(L).Item(2).ToString '        Short form
            CallArray(Crow).FullName = ds.Tables("Calls").Rows(L).Item(3).ToString '        Full form
            CallArray(Crow).Beats = ds.Tables("Calls").Rows(L).Item(5).ToString '        Beats

            ' SpkCheck chooses the spoken text: the Spk column when it is set, otherwise Voice1.
            If CBool(ds.Tables("Calls").Rows(L).Item(7)) Then
                CallArray(Crow).Spoken = ds.Tables("Calls").Rows(L).Item(6).ToString
            Else
                CallArray(Crow).Spoken = ds.Tables("Calls").Rows(L).Item(8).ToString
            End If
            Select Case Ti
                Case 12 '       hex mode
                    ' This holds for False and for any value above -1, but not for True, which
                    ' compares as -1; in that case headers go in before IDs 1100 and 1201, and IDs
                    ' above 1217 are left out.
                    If HexMode > -1 Then
                        Select Case Crow
                            Case 1100
                                LstActs.Items.Add(New ListItem(0, "", "SQUARE:"))
                            Case 1201
                                LstActs.Items.Add(New ListItem(0, "", "RECTANGLE:"))
                            Case Is > 1217
                                ' Continue For also skips setting Hex to Standard and adding to the
                                ' long list for these rows, not just the LstActs entry.
                                Continue For
                        End Select
                    End If
                    ' SizeText pads the short name so that the Spk text added next starts at about
                    ' the same place in each row.
                    selstr = SizeText(CallArray(Crow).ShortName & Space(3))
                    tstr = selstr & ds.Tables("Calls").Rows(L).Item(6).ToString
                    LstActs.Items.Add(New ListItem(Crow, CallArray(Crow).Spoken, tstr))
                Case 13
                    ' Only group 13 IDs below 1325 become window voice commands, after the two
                    ' fixed header rows.
                    If Crow < 1325 Then
                        LstWinCmds.Items.Add(New ListItem(Crow, "", CallArray(Crow).Spoken))
                    End If
            End Select

            CallArray(Crow).Hex = CType(ds.Tables("Calls").Rows(L).Item(9), Integer)
            CallArray(Crow).HexZ = CType(ds.Tables("Calls").Rows(L).Item(10), Boolean)
            CallArray(Crow).Key = ds.Tables("Calls").Rows(L).Item(11).ToString
            CallArray(Crow).Gen = CType(ds.Tables("Calls").Rows(L).Item(12), Integer)
            ' Every loaded call starts as part of My Calls; MyClear mode 1 restores this same
            ' state.
            CallArray(Crow).InMyCalls = True
            CallArray(Crow).Flow = ds.Tables("Calls").Rows(L).Item(13).ToString
            CallArray(Crow).Standard = ds.Tables("Calls").Rows(L).Item(19).ToString
            ' Only groups below 5, 7, 9 and 12 reach LongList; group 9 rows count only for IDs 981
            ' to 993, rows with Var -1 are left out, and with HexMode True so are IDs above 1199.
            Select Case Ti
                Case Is < 5, 7, 9, 12
                    If Ti = 9 Then
                        If Crow < 981 Or Crow > 993 Then Continue For
                    End If
                    If CType(ds.Tables("Calls").Rows(L).Item(4), Integer) = -1 Then Continue For
                    If HexMode = True Then
                        If CType(ds.Tables("Calls").Rows(L).Item(9), Integer) = 2 Then Continue For
                        If Crow > 1199 Then Continue For
                    End If
                    ' Each entry is the trimmed phrase padded to 50 characters and then the ID as
                    ' four digits, so sorting orders by phrase and the ID starts at character 51.
                    If CBool(ds.Tables("Calls").Rows(L).Item(7)) Then LongList.Add(Trim(ds.Tables("Calls").Rows(L).Item(6).ToString).PadRight(50) & Format(Crow, "0000"))
                    ' Only column 8 (Voice1) and columns 14 to 18 (Voice2 to Voice6) pass this
                    ' test; columns 9 to 13 are not phrases.
                    For ColNum = 8 To 18
                        If Not (ColNum = 8 Or ColNum > 13) Then Continue For
                        If IsNothing(ds.Tables("Calls").Rows(L).Item(ColNum)) Then Continue For
                        tstr = ds.Tables("Calls").Rows(L).Item(ColNum).ToString
                        ' Database nulls arrive as DBNull, not Nothing, and give an empty string
                        ' from ToString, so this check is what drops them.
                        If tstr = "" Then Continue For
                        LongList.Add(Trim(ds.Tables("Calls").Rows(L).Item(ColNum).ToString).PadRight(50) & Format(Crow, "0000"))
                    Next ColNum
            End Select
        Next L
        LongList.Sort()
        ' LoadCallLabels and LoadShortList read CallArray, so they run only after every row is
        ' stored.
        LoadCallLabels()
        LoadShortList()

        Exit Sub

E0:
        ' Resume Next carries on after a failing statement, so a bad field loses only that one
        ' assignment and the rest of its row is still stored.
        Resume Next
    End Sub

    Private Function SizeText(ByVal txt As String) As String
        Dim V As Integer
        On Error Resume Next
        Dim FTxt As New FormattedText(txt, CultureInfo.GetCultureInfo("en-us"), FlowDirection.LeftToRight, New Typeface("Tacoma"), 11 * Scale, Brushes.Black)

        ' Spaces are added so the text nears 32 units wide, counting each space as 3.5 units; e.g.
        ' a width of 18 gives (32 - 18) / 3.5 = 4 spaces. Text wider than 32 gives a negative
        ' count, Space raises, and the text is returned unpadded.
        V = CInt((32 - FTxt.Width) / 3.5)
        txt = txt & Space(V)
        Return txt
    End Function

    Private Sub LoadCallLabels()
        On Error GoTo E0
        Dim Spt As Integer, L As Integer, C As Integer, Lab As Label

        For L = 0 To CallArray.Count - 1
            ' Labels are set only for real IDs in groups up to 4 whose Program is 0 or below;
            ' Program -1 gets a black border and 0 a clear one.
            If CallArray(L).CallID = 0 Or CallArray(L).CGroup > 4 Then Continue For
            C = CallArray(L).Program
            If C > 0 Then Continue For
            Spt = CallArray(L).CallID
            Lab = GrdMain.FindName("CLab" & Spt)
            If Not IsNothing(Lab) Then
                Lab.Content = CallArray(L).ShortName
                Lab.ToolTip = CallArray(L).FullName
                Lab.Background = Brushes.Transparent
                Select Case C
                    Case 0
                        Lab.BorderBrush = Brushes.Transparent
                    Case -1
                        Lab.BorderBrush = Brushes.Black
                End Select
            End If
        Next
        'rem version strings on generic hexboxes
        CLabGen1.ToolTip = CallArray(981).FullName
        ' The generic hex boxes take their tooltips from the fixed IDs 981 to 987 and 1011 to
        ' 1013.
        CLabGen2.ToolTip = CallArray(982).FullName
        CLabGen3.ToolTip = CallArray(983).FullName
        CLabGen4.ToolTip = CallArray(984).FullName
        CLabGen5.ToolTip = CallArray(985).FullName
        CLabGen6.ToolTip = CallArray(986).FullName
        CLabGen7.ToolTip = CallArray(987).FullName
        CLabGen11.ToolTip = CallArray(1011).FullName
        CLabGen12.ToolTip = CallArray(1012).FullName
        CLabGen12.BorderBrush = Brushes.Transparent
        CLabGen13.ToolTip = CallArray(1013).FullName
        CLabGen13.BorderBrush = Brushes.Transparent

        Exit Sub

E0:
        Resume Next
    End Sub

    Private Sub LoadShortList()
        On Error GoTo E0
        Dim L As Integer, C As Integer

        ShortList.Clear()
        ' Slot 0 holds no call, so the loop starts at 1.
        For L = 1 To CallArray.Count - 1
            C = CallArray(L).CGroup
            If C > 0 Then
                ' Character C of CallGroups switches group C on, so only groups 1 to 9 can be
                ' included; e.g. "101" includes groups 1 and 3.
                If C < 10 And Mid(CallGroups, C, 1) = "1" Then
                    ' The short name is padded to 15 characters, so the sort orders by name, and
                    ' the ID follows unpadded.
                    ShortList.Add(CallArray(L).ShortName.PadRight(15) & CallArray(L).CallID)
                End If
            End If
        Next
        ShortList.Sort()

        Exit Sub

E0:
        Resume Next
    End Sub

    Private Sub RefreshToolTips()
        'rem clear old tooltips
        Dim L As Integer, Lab As Label, C As Integer, Spt As Integer

        For L = 0 To CallArray.Count - 1
            ' The same filter as LoadCallLabels is used; Program 0 labels get their full name
            ' back, and Uid is cleared on both Program 0 and Program -1 labels.
            If CallArray(L).CallID = 0 Or CallArray(L).CGroup > 4 Then Continue For
            Spt = CallArray(L).CallID
            C = CallArray(L).Program
            Select Case C
                Case 0
                    Lab = GrdMain.FindName("CLab" & Spt)
                    If Not IsNothing(Lab) Then
                        Lab.ToolTip = CallArray(L).FullName
                        Lab.Uid = ""
                    End If
                Case -1
                    Lab = GrdMain.FindName("CLab" & Spt)
                    If Not IsNothing(Lab) Then Lab.Uid = ""
            End Select
        Next L
    End Sub
    '------------------------------------------------------------------
    '                                      My Calls 
    '------------------------------------------------------------------

    Private Sub ClearCallList()
        On Error Resume Next
        Dim L As Integer, Lab As Label

        ' Labels LLab1 to LLab180 in GrdList are emptied and collapsed, and LIndex goes back to 0
        ' so the next fill starts at the first label.
        For L = 1 To 180
            Lab = GrdList.FindName("LLab" & L)
            If Not IsNothing(Lab) Then
                Lab.Content = ""
                Lab.ToolTip = ""
                Lab.Foreground = Brushes.Black
                Lab.Visibility = Windows.Visibility.Collapsed
            End If
        Next L
        LIndex = 0
    End Sub

    Private Sub ComMyLists_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles ComMyLists.SelectionChanged
        Dim V As Integer, tstr As String = ""

        ' The index is read before the IsLoad check, so even a call made while IsLoad is set reads
        ' it before returning.
        V = ComMyLists.SelectedIndex
        On Error Resume Next
        If IsLoad Then Exit Sub
        If V = -1 Or ComMyLists.Items.Count = 0 Then
            MyClear(CurrentMode, True)
            Exit Sub
        End If

        ' Uid holds the previously chosen index; if MySaveList returns 1, that index is put back
        ' under IsLoad, so the re-entered handler returns at once and the new choice is dropped.
        If BtMySave.Background Is Brushes.LightSalmon And Not ComMyLists.Uid = "" Then
            If MySaveList(CurrentMode) = 1 Then
                IsLoad = True
                ComMyLists.SelectedIndex = CType(ComMyLists.Uid, Integer)
                IsLoad = False
                Exit Sub
            End If
        End If
        ' Saved as text in Uid so that the save check above can restore it.
        ComMyLists.Uid = V
        ComMyLists.Tag = CType(ComMyLists.Items(V), ListItem).ListItemNme
        tstr = CType(ComMyLists.Items(V), ListItem).ListItemTag
        ' The list item's tag is passed to the loader for calls in mode 1 and for forms in mode 2.
        Select Case CurrentMode()
            Case 1
                MyCallsLoad(tstr)
            Case 2
                MyFormsLoad(tstr)
        End Select
        BtMySave.Background = Brushes.LightGray
    End Sub

    Private Sub LbMyEdit_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles LbMyEdit.MouseDown
        On Error Resume Next
        MyOpen()
        MyFiles(CurrentMode)
    End Sub

    Private Sub MyListOptions(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        On Error Resume Next
        If IsLoad Then Exit Sub
        Dim V As Integer
        Dim rad As RadioButton = CType(e.OriginalSource, RadioButton)

        If rad.IsChecked Then
            Select Case rad.Name
                Case "OptMyCalls"
                    V = 1
                    GrdMyCalls.Background = Brushes.AliceBlue
                Case "OptMyForms"
                    V = 2
                    GrdMyCalls.Background = Brushes.SeaShell
            End Select
        End If
        ' The radio change is undone for a moment under IsLoad, so CurrentMode still reports the
        ' old mode while that mode is saved and applied.
        IsLoad = True
        Select Case V
            Case 1
                OptMyForms.IsChecked = True
            Case 2
                OptMyCalls.IsChecked = True
        End Select
        IsLoad = False
        If BtMySave.Background Is Brushes.LightSalmon Then
            ' When MySaveList returns 1 this exits with the old option still checked.
            If MySaveList(CurrentMode) = 1 Then Exit Sub
        End If
        MyApplyList(CurrentMode)
        IsLoad = True
        ' Only now is the newly chosen option checked again, so MyFiles and ListCalls see the new
        ' mode.
        Select Case V
            Case 1
                OptMyCalls.IsChecked = True
            Case 2
                OptMyForms.IsChecked = True
        End Select
        IsLoad = False
        BtMySave.Background = Brushes.LightGray
        MyFiles(CurrentMode)
        LastListCalls = ""
        ListCalls(0)
    End Sub

    Private Sub MyListChecks(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        On Error Resume Next
        Dim Chk As CheckBox = CType(e.OriginalSource, CheckBox)
        Dim tstr As String = ""

        If IsLoad Then Exit Sub
        If Chk.IsChecked Then
            Select Case Chk.Name
                Case "ChkMyCalls"
                    tstr = LbMyCalls.Content.ToString
                    ' The calls list counts as missing when it has no name or is not loaded;
                    ' MyFiles then picks one, and a result of 0 clears the check colour.
                    If MyCalls = "" Or MyCallsLoaded = False Then
                        Select Case MyFiles(1)
                            Case 0
                                MyClose(0)
                                ChkMyCalls.Background = Brushes.White
                            ' Case True matches a MyFiles result equal to True, which compares as
                            ' -1. Other nonzero results change nothing.
                            Case True
                                MyApplyList(1)
                                ChkMyCalls.Background = Brushes.Plum
                        End Select
                    End If
                Case "ChkMyForms"
                    tstr = LbMyForms.Content.ToString
                    ' The forms list counts as loaded only when MyFormsList is exactly 301
                    ' characters long.
                    If MyForms = "" Or Not Len(MyFormsList) = 301 Then
                        Select Case MyFiles(2)
                            Case 0
                                MyClose(0)
                                ChkMyForms.Background = Brushes.White
                            Case True
                                MyApplyList(2)
                                ChkMyForms.Background = Brushes.Plum
                        End Select
                    End If
            End Select
        Else
            Select Case Chk.Name
                Case "ChkMyCalls"
                    ' Unchecking passes NoList False, so the list name stays and can be applied
                    ' again later.
                    MyClear(1, False)
                    ChkMyCalls.Background = Brushes.White
                Case "ChkMyForms"
                    MyClear(2, False)
                    ChkMyForms.Background = Brushes.White
            End Select
        End If
        MyFlagOnOff()
        LastListCalls = ""
        ListCalls(0)
    End Sub

    Private Sub MyFlagOnOff()
        Dim dum As String = ""
        On Error Resume Next
        If ChkMyCalls.IsChecked Or ChkMyForms.IsChecked Then
            LbMYFlag.Visibility = Windows.Visibility.Visible
            LbMyCalls.Content = MyCalls
            LbMyForms.Content = MyForms
            dum = MyCalls
            ' The tooltip joins both names with "/", e.g. "A/B active", or shows MyForms alone
            ' when MyCalls is empty.
            If dum = "" Then dum = MyForms Else dum = dum & "/" & MyForms
            If Not dum = "" Then LbMYFlag.ToolTip = dum & " active"
        Else
            LbMYFlag.Visibility = Windows.Visibility.Hidden
            LbMYFlag.ToolTip = ""
        End If
    End Sub

    Private Sub MyOptions()
        On Error Resume Next
        LastListCalls = ""
        ListCalls(0)
    End Sub

    Private Sub MyOpen()
        On Error Resume Next
        ' The panel stays shut when Explore is blocked or chat is active.
        If BlockedInMode("Explore") Or Chat > 0 Then Exit Sub
        HidePanels()
        If LayoutMode = 2 Then
            GetShadows("BORFI")
        Else
            GetShadows("ORFI")
        End If
        GrdMyCalls.Visibility = Windows.Visibility.Visible
        GrdExplore.Visibility = Windows.Visibility.Visible
    End Sub

    Private Sub MyClear(ByVal mode As Integer, ByVal NoList As Boolean)
        On Error Resume Next
        ' IsLoad stays set while the checkboxes are changed, so MyListChecks returns without
        ' acting.
        IsLoad = True
        Select Case mode
            Case 1 ' My calls
                Dim L As Integer
                For L = 0 To CallArray.Count - 1
                    CallArray(L).InMyCalls = True
                Next L
                ChkMyCalls.IsChecked = False
                ChkMyCalls.Background = Brushes.White
                If NoList Then
                    MyCalls = ""
                    LbMyCalls.Content = ""
                End If
            Case 2 ' My forms
                MyFormsList = ""
                ChkMyForms.IsChecked = False
                ChkMyForms.Background = Brushes.White
                If NoList Then
                    MyForms = ""
                    LbMyForms.Content = ""
                End If
        End Select
        ' LstMy and the combo box are cleared only when the cleared mode is the one on show.
        If mode = CurrentMode() Then
            LstMy.Items.Clear()
            ComMyLists.SelectedIndex = -1
            IsLoad = False
        End If
        BtMySave.Background = Brushes.LightGray
        IsLoad = False
    End Sub

    Private Function CurrentMode() As Integer
        On Error Resume Next
        ' Any state other than OptMyCalls being checked counts as mode 2.
        If OptMyCalls.IsChecked = True Then
            Return 1
        Else
            Return 2
        End If
    End Function

    Private Sub BtMyClose_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles BtMyClose.MouseDown
        On Error Resume Next
        MyClose(1)
    End Sub

End Class
