' Turns a stored module (a string of 19-character call records) into preview lines, and splices
' modules or single calls into the routine list LstRoutine. ListMod fills ModList and
' LstModPreview from the module string, and AppMod later reads the 18-character record tags back
' out of LstModPreview. When calls are spliced in, the calls that follow are saved to AppList and
' removed; after new calls are added, AppendFromList replays them through WaitTimer.
' CheckAfterInsert colours AppList green or red depending on whether the saved calls fit the
' current form. The shared flags MAppIns, IsLoad, AppForm, MsgCode and GrdModules.Tag tie these
' steps together, so each step expects the values the one before it left behind.
Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports Dorbevio.MainModule

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Each record holds 18 characters in the layout that AppMod parses: chars 1-3 are the call
    ''' number, char 4 is ".", chars 5-7 are the form and chars 8-11 are act data. Inside ModDet,
    ''' the record for loop index Ind starts at position Ind+1.
    ''' </summary>
    Private Sub ListMod(ByVal ModID As Integer, ByVal SwapHS As Boolean)

        Dim CallID, ACallID, LastForm, FormCode, ArrInt, Ind As Integer
        Dim FormCall As Boolean
        Dim ACallName, APrevName As String
        Dim ModDet As String = ""
        Dim Det As String = ""
        Dim LastAnAct As String = ""
        Dim Sql As String = ""
        Dim ModFormName As String
        Dim TagString As String = ""
        ModFormName = ""
        LastAnAct = ""
        APrevName = ""

        Dim FormDs As New DataSet
        Dim ModAdapter As OleDbDataAdapter

        ' Any failing step, such as a missing row or a bad CInt, is skipped and its variable keeps
        ' its earlier value.
        On Error Resume Next

        ' The parameter is overwritten here, so the two SwapHeadsSides calls below only run if
        ' this line changes.
        SwapHS = False

        IsLoad = True
        ModList.Clear()
        LstModPreview.Items.Clear()
        IsLoad = False

        ' ModID 0 previews the string already held in LstModPreview.Tag instead of reading the
        ' database.
        If ModID = 0 Then
            ModDet = LstModPreview.Tag.ToString
        Else
            Sql = "SELECT Name, Code, Text FROM Modules WHERE ModID = " & ModID & ";"
            ModAdapter = New OleDbDataAdapter(Sql, Connection)
            ModAdapter.Fill(FormDs, "Mods")
            ' Column index 1 is Code, the second field in the SELECT, and only the first row is
            ' used.
            ModDet = FormDs.Tables("Mods").Rows(0).Item(1).ToString
        End If

        ' Positions 6-8 of ModDet are chars 5-7 of the first record, which starts at position 2;
        ' the string is implicitly converted to Integer.
        LastForm = Mid(ModDet, 6, 3)

        If SwapHS = True Then ModDet = SwapHeadsSides(ModDet, 1)

        ModFormName = GetFormName(LastForm, False)
        ' GetFormName returns two 20-character fields, which are trimmed and joined with one
        ' space.
        ModFormName = Trim(Mid(ModFormName, 1, 20)) & " " & Trim(Mid(ModFormName, 21, 20))
        TagString = ModFormName
        ModList.Add(New ListItem(0, "", TagString))
        ' ReviseArr runs for the form before TempArrC is indexed below, and that order is kept
        ' again at the end of the method.
        ReviseArr(LastForm, False)

        ' Char 8 of the first record is a 1-based digit, so TempArrC is indexed with ArrInt - 1.
        ArrInt = CInt(Mid(ModDet, 9, 1))
        TagString = Space(3) & GetArrName(TempArrC(ArrInt - 1)) & "  ARR."
        Det = Mid(ModDet, 2, 18)
        ModList.Add(New ListItem(0, Det, TagString))

        ' The loop stops short of the last record, which only supplies the closing form lines
        ' after the loop. Example: with Len 76 the limit is 39, so Ind takes the values 1, 20 and
        ' 39, three calls are listed, and the record at Ind 58 is read last.
        For Ind = 1 To Len(ModDet) - 37 Step 19

            LastForm = Mid(ModDet, Ind + 5, 3)
            FormCall = False
            
            Select Case Mid(ModDet,Ind+17,1)
               Case "2", "4", "6", "8"
                    Select Case Mid(LastAnAct,1,1)
                            Case "1" : Mid(LastAnAct,1,1)="2"
                            Case "2" : Mid(LastAnAct,1,1)="1"
                    End Select
               Case "H", "T" : FormCall = True
            End Select

            If SwapHS = True Then ModDet = SwapHeadsSides(ModDet, Ind)
            ACallID = CInt (Mid (ModDet, Ind+1, 3))
            ACallName = GetBeatsAndName(ACallID, LastForm, False)
            ' Example: call 12 with MsgCode 3 gives CallID 1203.
            CallID = ACallID * 100 + MsgCode
            LastAnAct = Mid(ModDet, Ind+9, 3)
            ModFormName = GetActNameFromCode(LastAnAct, LastForm, False)

            ' The action name is shown only when it changes from the previous line; repeats are
            ' indented by three spaces instead.
            If ModFormName = APrevName Then
                TagString = Space(3) & ACallName
            Else
                TagString = ModFormName & " " & ACallName
                APrevName = ModFormName
            End If

            ArrInt=20
            ' Ind + 20 is where the following record starts, so each ModList call line carries the
            ' record after it.
            Det = Mid (ModDet, Ind+ArrInt,18)

            ModList.Add (New ListItem(CallID, Det, TagString))
            ' The preview item keeps the call's own 18-character record, which AppMod parses when
            ' the module is inserted.
            LstModPreview.Items.Add (New ListItem(0, Mid(ModDet,Ind+1,18), TagString))

        Next

        ModFormName = ""
        ' After the loop, Ind is one step past the last value, for example 58 when Len is 76, so
        ' this reads the form of the final record.
        FormCode = CInt(Mid(ModDet, Ind+5, 3))
        ModFormName = GetFormName(FormCode, False)
        TagString = Trim(Mid(ModFormName, 1, 20)) & " " & Trim(Mid(ModFormName, 21, 20))
        ModList.Add(New ListItem(0, "", TagString))
        ReviseArr(FormCode, False)
        ' Ind-19+27 equals Ind+8, which is char 8 of that final record, the same field the header
        ' read at position 9.
        ArrInt = CInt(Mid(ModDet, Ind-19+27, 1))
        TagString = Space(3) & GetArrName (TempArrC(ArrInt-1)) & " ARR."
        ModList.Add(New ListItem(0, "", TagString))

    End Sub

    ''' <summary>
    ''' Flips char ind+9 between "1" and "2" and leaves any other value as it is. With ind 0 this is
    ''' char 9 of a bare record; with a ModDet index it is char 9 of the record starting at ind+1.
    ''' The Mid statement changes only the ByVal copy, so callers must use the returned string.
    ''' </summary>
    Public Function SwapHeadsSides (ModStr As String, ind As Integer) As String

        On Error Resume Next
        Select Case Mid(ModStr,ind+9,1)
            Case "1" : Mid(ModStr,ind+9,1)="2"
            Case "2" : Mid(ModStr,ind+9,1)="1"
        End Select

        Return ModStr

    End Function

    ''' <summary>
    ''' Mode 1 inserts the preview module, 2 appends it and replays the following calls, 3 replaces
    ''' from the selection onward, 4 removes the selected call, and 99 only runs the checks. Returns
    ''' False when it is blocked, refused or cancelled.
    ''' </summary>
    Public Function AppMod (Mode As Integer) As Boolean

        Dim ActName,Act9 As String
        Dim put As String = ""

        Dim C, L, ModLns, CallInd As Integer
        Dim Num As Integer
        Dim AppPrompt As Boolean = False
        
        ' L1 resumes at the next statement, so a failing line is skipped much as with Resume Next.
        On Error GoTo L1

        If BlockedInMode ("AppMod") = True Then Return False
        SetStack(0)

        ' GrdModules.Tag holds the insert position; values below 2 are raised to 2.
        CallInd = CInt(GrdModules.Tag.ToString)

        If CallInd < 2 Then CallInd = 2
        If CallInd > 2 Then
            ' For every mode, the call before the position must be a plain record of exactly 18
            ' characters with "." at char 4; otherwise the refusal message is shown.
            put = CType(LstRoutine.Items(CallInd - 1), ListItem).ListItemTag.ToString
            If Not (Len(put) = 18) _
                Or Not (Mid(put, 4, 1) = ".") Then

                GoTo L0
            End If
        End If

        If Mode > 1 Then

            ' Every mode above 1, including append, also needs all later calls to pass
            ' CheckIfNormal.
            If CheckIfNormal(CallInd) = False Then

L0:
                Msg = "To append/insert/remove calls or modules, the preceeding call must be normal (not asymmetric, manual or combi mode)."
                Msg = Msg & vbNewLine & vbNewLine & "Methods other than append also require that all following calls are normal."
                CallMessage (1, 2, 2, "AppMod", "")
                Return False
            End If

        End If

        ' Cleared so that CheckAfterInsert uses SquForm, unless Mode 4 sets AppForm below.
        AppForm = 0

        Select Case Mode

            Case 99

            Case 1 'Insert

                ' Insert keeps a backup first, then removes every item from CallInd onward; these
                ' items are not re-added.
                RoutBackup
                IsLoad = True

                ' RemoveAt at a fixed index, repeated Count - CallInd times, empties the tail of
                ' the list.
                For L = 1 To LstRoutine.Items.Count - CallInd
                    LstRoutine.Items.RemoveAt(CallInd)
                Next

                IsLoad = False
                MAppIns = 1
                ModLns = LstModPreview.Items.Count

                For L = 0 To LstModPreview.Items.Count - 1
                    put = CType(LstModPreview.Items.Item(L), ListItem).ListItemTag

                    ' The swap runs only when the checkbox is both visible and ticked.
                    If ChkModSwap.Visibility = Visibility.Visible And ChkModSwap.IsChecked = True Then put = SwapHeadsSides(put,0)

                    Act9 = Mid(put, 8, 4)

                    ' HexMode picks which pair of act-code routines turns chars 8-11 into ActCode
                    ' before the call is made.
                    If HexMode = True Then
                        SetActsFromCode(Act9)
                        ActCode = GetActCode(SquForm)
                    Else
                        HexSetActsFromCode(Act9)
                        ActCode = HexGetActCode()(SquForm)
                    End If

                    C = CInt(Mid(put, 1, 3))

                    ' Call numbers 991-998 map down by 10, so 993 gives 983. Any other number is
                    ' joined with its form, so "012" and "045" give 12045.
                    Select Case C
                        Case 991 To 998 : Num = CInt(Mid(put, 1, 3)) - 10
                        Case Else : Num = CInt(Mid(put, 1, 3) & Mid(put, 5, 3))
                    End Select

                    NextCall (Num, "")
                    ' NextCall runs once per record, with a 100 ms pause between calls.
                    Sleep (100)

                Next

                SaveFlag (True)
                MAppIns = 0
                RoutFinish ()
                RoutBackup()

                LstRoutine.SelectedIndex = -1
                ' Clearing the selection first makes the new index apply even if it matches the
                ' old one.
                LstRoutine.SelectedIndex = LstRoutine.Items.Count - 2 - ModLns

            Case 2 'Append

                RoutBackup()
                AppList.Items.Clear

                ' Each saved entry takes its name from item L and its tag from item L-1. The last
                ' two list items are not copied.
                For L = CallInd To LstRoutine.Items.Count - 3

                    ActName = CType(LstRoutine.Items.Item(L), ListItem).ListItemNme.ToString
                    put = CType(LstRoutine.Items.Item(L - 1), ListItem).ListItemTag.ToString
                    AppList.Items.Add(New ListItem(0, put, ActName))

                Next

                IsLoad = True

                For L = 1 To LstRoutine.Items.Count - CallInd
                    LstRoutine.Items.RemoveAt(CallInd)
                Next

                IsLoad = False
                MAppIns = 1

                ModLns = LstModPreview.Items.Count

                ' Append replays the module without the swap option, the HexMode branch or the
                ' 991-998 mapping.
                For L = 0 To LstModPreview.Items.Count - 1
                    put = CType(LstModPreview.Items.Item(L), ListItem).ListItemTag.ToString
                    Act9 = Mid(put,8,4)
                    SetActsFromCode(Act9)
                    ActCode = GetActCode(SquForm)
                    Num = CInt(Mid (put, 1, 3) & Mid(put, 5, 3))
                    NextCall(Num, "")
                    Sleep(100)
                Next

                ' Marking the list Green means AppendFromListWaiting will not ask for
                ' confirmation; that step runs later, through WaitTimer.
                AppList.Tag = "Green"
                AppendFromList()
                IsLoad = True

                ' The inserted module lines are selected. Multiple selection mode also stops
                ' AppendFromListWaiting from clearing the selection afterwards.
                LstRoutine.SelectionMode = SelectionMode.Multiple
                LstRoutine.Refresh

                For L = CallInd to CallInd + ModLns - 1
                   CType(LstRoutine.ItemContainerGenerator.ContainerFromIndex(L), ListBoxItem).IsSelected = True
                Next

                IsLoad = False

            ' Saves the calls that follow, shows them in red and removes them, so the user can add
            ' new calls before AppendFromList restores them.
            Case 3 'Replace this call with new call(s)

                Msg = "Going to insert your next call(s) after"
                Msg = Msg & vbNewLine & Trim (CType(LstRoutine.Items.Item(CallInd - 1), ListItem).ListItemNme.ToString)
                Msg = Msg & vbNewLine & vbNewLine & "To continue with the remaining calls, click when you see Green."

                CallMessage (1, 3, 2, "AppMod", "")

                ' MsgCode 1 is the cancel answer from CallMessage.
                If MsgCode = 1 Then Return False

                RoutBackup()
                ' From here on, the selected index replaces the tag position, and it is stored on
                ' BtModAppend.Tag.
                CallInd = LstRoutine.SelectedIndex
                BtModAppend.Tag = CStr(CallInd)
                AppList.Items.Clear

                For L = CallInd To LstRoutine.Items.Count - 3

                    ActName = CType(LstRoutine.Items.Item(L), ListItem).ListItemNme.ToString
                    put = CType(LstRoutine.Items.Item(L - 1), ListItem).ListItemTag.ToString
                    AppList.Items.Add (New ListItem (0, put, ActName))

                Next

                AppList.Background = ColRed.Background
                AppList.Opacity = 0.7
                GrdApp.Visibility = System.Windows.Visibility.Visible
                ' LbAppCall stays hidden in this mode; Mode 4 shows it.
                LbAppCall.Visibility = System.Windows.Visibility.Hidden

                IsLoad = True

                For L = 1 To LstRoutine.Items.Count - CallInd
                    LstRoutine.Items.RemoveAt(CallInd)
                Next

                IsLoad = False
                ' MAppIns 3 keeps the insert session open until AppFinish sets it back to 0.
                MAppIns = 3
                SaveFlag (True)

            ' Removes the selected call and positions the routine at the call before it.
            ' GrdModules.Tag is moved back by one, so repeating the procedure removes the previous
            ' call next.
            Case 4

                Msg = "Going to remove " & Trim(CType(LstRoutine.Items.Item(CallInd), ListItem).ListItemNme.ToString)
                Msg = Msg & vbNewLine & "and insert your next call(s) after this."
                Msg = Msg & vbNewLine & "To remove the previous call, repeat this procedure."
                Msg = Msg & vbNewLine & vbNewLine & "To continue with the remaining calls, click when you see Green."

                CallMessage (1, 3, 2, "AppMod", "")
                If MsgCode = 1 Then Return False

                CallInd = LstRoutine.SelectedIndex
                ' The preceding call's form (chars 5-7) becomes AppForm, which CheckAfterInsert
                ' compares against.
                AppForm = CInt(Mid(CType(LstRoutine.Items.Item(CallInd - 1), ListItem).ListItemTag.ToString, 5, 3))
                GrdModules.Tag = CStr(CallInd - 1)

                ' On a repeat the grid is already visible, so the calls saved the first time are
                ' kept and not copied again.
                If Not (GrdApp.Visibility = Visibility.Visible) Then

                    RoutBackup()
                    AppList.Items.Clear

                    ' Copying starts at CallInd + 1, so the removed call is left out of AppList.
                    For L = CallInd + 1 To LstRoutine.Items.Count - 3

                        ActName = CType(LstRoutine.Items.Item(L), ListItem).ListItemNme.ToString
                        put = CType(LstRoutine.Items.Item(L - 1), ListItem).ListItemTag.ToString
                        AppList.Items.Add(New ListItem(0, put, ActName))

                    Next

                    AppList.Background = ColRed.Background
                    AppList.Opacity = 0.7
                    GrdApp.Visibility = System.Windows.Visibility.Visible
                    LbAppCall.Visibility = System.Windows.Visibility.Visible

                End If

                IsAnimated = False
                ' Rebuilds the routine up to the preceding call with IsAnimated off, then turns
                ' animation back on.
                InitRoutine(CallInd -1)
                IsAnimated = True

                IsLoad = True

                For L = 1 To LstRoutine.Items.Count - CallInd
                    LstRoutine.Items.RemoveAt(CallInd)
                Next

                LstRoutine.SelectedIndex = CallInd - 1
                IsLoad = False
                MAppIns = 3
                ' Colours AppList to show whether the saved calls can follow the new end of the
                ' routine.
                CheckAfterInsert()
                SaveFlag(True)

        End Select

        Return True

L1:     Resume Next

    End Function

    ''' <summary>
    ''' Returns False if any later non-empty tag is longer than 18 characters or lacks "." at char
    ''' 4. Empty tags are skipped, and an index at or past the last item gives True.
    ''' </summary>
    Public Function CheckIfNormal (LInd As Integer) As Boolean

        Dim ActName As String
        Dim L As Integer

        On Error Resume Next

        For L = LInd + 1 To LstRoutine.Items.Count - 1
            ActName = CType(LstRoutine.Items(L), ListItem).ListItemTag.ToString
            If Not (ActName = "") Then
                If Len(ActName) > 18 _
                    Or Not (Mid(ActName, 4, 1) = ".") Then Return False
            End If
        Next

        Return True

    End Function

    ''' <summary>
    ''' Only the first saved call is tested. Because errors are skipped, a failed read leaves its
    ''' variable at its start value, for example FormID 0.
    ''' </summary>
    Private Sub CheckAfterInsert ()

        Dim LastA9 As String
        Dim ActCallID,FormID,CurForm As Integer
        Dim LastActCode As String = ""
        Dim LoopActCode As String = ""
        Dim LoopA9 As String = ""
        Dim LastA9str As String = ""
        Dim e As Boolean = False
        Dim InsOK As Boolean = False

        On Error Resume Next

        IsLoad = True
        LstRoutine.SelectedIndex = LstRoutine.Items.Count - 1
        IsLoad = False

        LoopActCode = CType(AppList.Items(0), ListItem).ListItemTag

        FormID = CInt(Mid(LoopActCode,5,3))
        ActCallID = CInt(Mid(LoopActCode,1,3))
        ' Char 8 goes through CInt and back into a String, so a digit such as "2" compares as "2"
        ' below.
        LoopA9 = CInt(Mid(LoopActCode, 8, 1)) 'first char
        LastA9 = Mid(LoopActCode, 9, 3) 'next 3 chars
        ' The entry counts as an exception if char 18 is "1" or its CallArray entry has Gen 0.
        If Mid(LoopActCode, 18,1)="1" Or CallArray(ActCallID).Gen = 0 Then e = True

        ' With no AppForm, the current SquForm and the first char of ActCode are the reference.
        ' Otherwise the reference is AppForm and char 8 of the last routine tag, or of MState if
        ' that tag is empty.
        If AppForm = 0 Then
            CurForm = SquForm
            LastActCode = Mid(ActCode, 1, 1)
        Else
            CurForm = AppForm
            LastA9str = CType(LstRoutine.Items.Item(LstRoutine.Items.Count-1), ListItem).ListItemTag
            If LastA9str = "" Then LastA9str = MState
            LastActCode = Mid(LastA9str,8,1)
        End If

        ' The form must match first; then char 8 being "1", matching the reference, or the
        ' exception passes. Example: form 045 against SquForm 045, char 8 "2" and ActCode starting
        ' "2" gives Green; form 046 is always Red.
        If FormID = CurForm Then

            If LoopA9 = CStr(1) _
                Or LoopA9 = LastActCode _
                Or e = True Then InsOK = True

        End If

        If InsOK = True Then

            AppList.Background = ColGreen.Background
            AppList.Opacity = 0.7
            AppList.Tag = "Green"
        Else

            AppList.Background = ColRed.Background
            AppList.Opacity = 0.7
            AppList.Tag = "Red"
        End If

    End Sub

    ''' <summary>
    ''' Selects the last routine item before starting the replay, the same step CheckAfterInsert
    ''' takes.
    ''' </summary>
    Private Sub BtModAfter_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles BtModAfter.Click

        On Error Resume Next

        IsLoad = True
        LstRoutine.SelectedIndex = LstRoutine.Items.Count - 1
        IsLoad = False
        AppendFromList ()

    End Sub

    ''' <summary>
    ''' Only stores the job name in Waiter and starts WaitTimer; nothing is replayed within this
    ''' call.
    ''' </summary>
    Public Sub AppendFromList ()

        On Error Resume Next

        Waiter = "AppendFromList"
        WaitTimer.Start()

    End Sub

    ''' <summary>
    ''' Replays every saved AppList call after the current end of the routine, then closes the
    ''' insert session.
    ''' </summary>
    Private Sub AppendFromListWaiting ()

        Dim Put As String = ""
        Dim ActName As String = ""
        Dim ThisAct As String = ""
        Dim ActCallID, FormID, ActNum, L As Integer

        On Error GoTo L2

        ' MsgCode 3 stops here, and MsgCode 4 finishes the session first. For 4 or any other
        ' answer the replay still runs, because MAppIns is set back to 1 below.
        If Not (AppList.Tag.ToString = "Green") Then

            Msg = "The insert action has not been completed. End it anyway?"
            CallMessage (2,12,3,"AppendFromList","")

            Select Case MsgCode

                Case 3 : Return

                Case 4 : AppFinish ()

            End Select

        End If

        MAppIns = 1

        If AppList.Items.Count > 0 Then

            For L = 0 To AppList.Items.Count - 1

                ' If MAppIns drops to 0 during the loop, the remaining entries are skipped.
                If MAppIns > 0 Then

                    Put = CType(AppList.Items.Item(L), ListItem).ListItemTag.ToString
                    FormID = CInt(Mid(Put, 5, 3))
                    GetActives (FormID)
                    ThisAct = Mid(Put, 8, 4)
                    SetActsFromCode (ThisAct)
                    ActCode = GetActCode (FormID)
                    ActCallID = CInt(Mid(Put, 1, 3))

                    Select Case ActCallID

                        ' Here only 991-997 map down by 10; 998 is joined with its form like any
                        ' other call.
                        Case 991 To 997 : ActNum = ActCallID - 10
                        Case Else : ActNum = CInt(Mid(Put, 1, 3) & Mid(Put, 5, 3))

                    End Select

                    NextCall (ActNum, "")
                    Sleep(100)

                End If

            Next

        End If

        AppFinish ()
        RoutBackup ()
        ' The selection is cleared, except when Append left the module lines selected.
        If Not (LstRoutine.SelectionMode = SelectionMode.Multiple) Then
            IsLoad = True
            LstRoutine.SelectedIndex = -1
            IsLoad = False
        End If
        GrdMsg.Visibility = Visibility.Hidden
        Exit Sub

L2:     Resume Next

    End Sub

    ''' <summary>
    ''' Ends any insert mode: module items and the save flag are updated, MAppIns returns to 0 and
    ''' the routine is finished.
    ''' </summary>
    Private Sub AppFinish ()
        On Error Resume Next
        SetModItems ()
        SaveFlag (True)
        MAppIns = 0
        RoutFinish ()
    End Sub

    Private Sub AppList_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles AppList.SelectionChanged
        On Error Resume Next
        ' Selection is undone at once, so AppList only displays entries.
        AppList.SelectedIndex = -1
    End Sub

    ''' <summary>
    ''' Resets highlighting, Tag and Uid on the call labels: in layout 2 on each label named "CLab"
    ''' plus CallID for CallArray entries with CallID above 0 and CGroup below 5, otherwise on three fixed
    ''' labels.
    ''' </summary>
    Private Sub ResetCallLabels ()

        Dim mCLab As Label
        Dim L As Integer

        On Error Resume Next

        Select Case LayoutMode

            Case 2

                ' Layout 2 also empties the extra and custom lists before resetting the labels.
                LstExtra.Items.Clear()
                LstCustom.Items.Clear()

                For L = 0 To CallArray.Count - 1

                    If CallArray(L).CallID > 0 _
                        And CallArray(L).CGroup < 5 Then

                        ' Calls with no matching named label are skipped by the null check.
                        mCLab = CType (GrdMain.FindName ("CLab" & CallArray(L).CallID), Label)

                        If Not IsNothing (mCLab) Then

                            mCLab.Background = Brushes.Transparent
                            mCLab.Foreground = Brushes.Black
                            mCLab.Tag = ""
                            mCLab.Uid = ""

                        End If

                    End If

                Next

            Case Else

                ControlLabel5.Background = Brushes.Transparent
                ControlLabel5.Foreground = Brushes.Black
                ControlLabel5.Tag = ""
                ControlLabel5.Uid = ""
                ControlLabel168.Background = Brushes.Transparent
                ControlLabel168.Foreground = Brushes.Black
                ControlLabel168.Tag = ""
                ControlLabel168.Uid = ""
                ControlLabel171.Background = Brushes.Transparent
                ControlLabel171.Foreground = Brushes.Black
                ControlLabel171.Tag = ""
                ControlLabel171.Uid = ""

        End Select

    End Sub

    Private Sub SetListLabels ()

        On Error Resume Next
        ' HexMode + 1 is 0 only when HexMode is -1, which is the value True converts to in VB, and
        ' 1 or 2 when HexMode is 0 or 1.
        Select Case HexMode + 1

            Case 0

                StkGetouts.Visibility = Visibility.Visible
                CalcLabel379.Visibility = Visibility.Visible
                SecondaryLabel37.Visibility = Visibility.Visible
                Slash37.Visibility = Visibility.Visible
                SecondaryLabel112.Visibility = Visibility.Visible
                Slash112.Visibility = Visibility.Visible

                SecondaryLabel473.Visibility = Visibility.Hidden
                Slash473.Visibility = Visibility.Hidden
                ContentLabel448.Visibility = Visibility.Hidden
                SecondaryLabel449.Visibility = Visibility.Hidden
                Slash449.Visibility = Visibility.Hidden
                ContentLabel459.Visibility = Visibility.Hidden
                Slash459.Visibility = Visibility.Hidden
                ContentLabel450.Visibility = Visibility.Hidden
                Slash450.Visibility = Visibility.Hidden
                LbCrams.Content = ""
                ComForms.IsEnabled = True
                ComFGroups.IsEnabled = True

            Case 1, 2

                StkGetouts.Visibility = Visibility.Visible
                CalcLabel379.Visibility = Visibility.Visible
                SecondaryLabel37.Visibility = Visibility.Hidden
                Slash37.Visibility = Visibility.Hidden
                SecondaryLabel112.Visibility = Visibility.Hidden
                Slash112.Visibility = Visibility.Hidden

                SecondaryLabel473.Visibility = Visibility.Visible
                Slash473.Visibility = Visibility.Visible
                ContentLabel448.Visibility = Visibility.Visible
                SecondaryLabel449.Visibility = Visibility.Visible
                Slash449.Visibility = Visibility.Visible
                ContentLabel459.Visibility = Visibility.Visible
                Slash459.Visibility = Visibility.Visible
                ContentLabel450.Visibility = Visibility.Visible
                Slash450.Visibility = Visibility.Visible
                LbCrams.Content = ""
                ComForms.IsEnabled = True
                ComFGroups.IsEnabled = True

            ' Any other HexMode value hides the getouts group and locks the form combos. Unlike
            ' the other cases, it leaves LbCrams unchanged.
            Case Else

                StkGetouts.Visibility = Visibility.Hidden
                CalcLabel379.Visibility = Visibility.Hidden
                SecondaryLabel37.Visibility = Visibility.Visible
                Slash37.Visibility = Visibility.Visible
                SecondaryLabel112.Visibility = Visibility.Visible
                Slash112.Visibility = Visibility.Visible

                SecondaryLabel473.Visibility = Visibility.Hidden
                Slash473.Visibility = Visibility.Hidden
                ContentLabel448.Visibility = Visibility.Hidden
                SecondaryLabel449.Visibility = Visibility.Hidden
                Slash449.Visibility = Visibility.Hidden
                ContentLabel459.Visibility = Visibility.Hidden
                Slash459.Visibility = Visibility.Hidden
                ContentLabel450.Visibility = Visibility.Hidden
                Slash450.Visibility = Visibility.Hidden
                ComForms.IsEnabled = False
                ComFGroups.IsEnabled = False

                ' HexZOn(0) runs unless HexMode is 4 or 5.
                Select Case HexMode + 1

                    Case 5, 6

                    Case Else

                        HexZOn(0)

                End Select

        End Select

    End Sub

End Class
