' Runs the routine panel of the main window: four memory labels that store and recall a formation,
' two buttons that randomize the setup, a dispatcher for the routine toolbar, a six-slot backup
' ring for the routine list, and the list's selection handling. Routine rows move from LstRoutine
' into BackList slots through RoutBackup and come back through RoutRestore. BackInd and
' BtRoutRestore.Tag record which slot is current, with "-1" for none and "9" for slot 0 kept by
' ResetBackup. When Chat is 2, several actions send a chat message instead of acting locally, and
' when Chat is 1, local changes are echoed out. IsLoad is raised around changes made in code so
' that LstRoutine_SelectionChanged ignores them.
Imports System.IO.File
Imports SharpGL
Imports System.Speech.Synthesis
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Empties the four memory labels by clearing their Tag, which RndMouseUp reads as an unused
    ''' slot, and gives each the GetColor(1) background.
    ''' </summary>
    Private Sub ResetMems()
        On Error Resume Next

        MemberLabelOne.Tag = "" : MemberLabelOne.Background = GetColor(1)
        MemberLabelTwo.Tag = "" : MemberLabelTwo.Background = GetColor(1)
        MemberLabelThree.Tag = "" : MemberLabelThree.Background = GetColor(1)
        MemberLabelFour.Tag = "" : MemberLabelFour.Background = GetColor(1)

    End Sub

    Private Sub RndMouseDown(sender As Object, e As Input.MouseButtonEventArgs)

        On Error Resume Next

        ' The name from its fourth character on selects the action, so only the suffixes "11" and
        ' "22" trigger randomizing.
        Dim B As Label = sender, RTmp As String = Mid(B.Name, 4)

        ' "11" randomizes the formation as well as the arrangement, and "22" keeps the formation.
        ' Any other label only records the press time in Ticks so that RndMouseUp can tell a long
        ' press from a click.
        Select Case RTmp
            Case "11"
                ' With Chat at 2 the request goes out over chat and nothing changes locally.
                If Chat < 2 Then
                    RndState(True)
                Else
                    ChatSend("WW0003025" & UserName.PadRight(15) & "XYZ")
                End If
            Case "22"
                If Chat < 2 Then
                    RndState(False)
                Else
                    ChatSend("WW0003026" & UserName.PadRight(15) & "XYZ")
                End If
            Case Else
                Ticks = Environment.TickCount
        End Select

    End Sub

    Private Sub RndMouseUp(sender As Object, e As Input.MouseButtonEventArgs)

        Dim Frm As Integer, MStr As String = "", IsHex As Boolean, B As Label
        Dim FTmp As String = "", MemStr As String = ""

        On Error Resume Next

        ' The prefix is five characters so that the stored tag lands at position 6 of the recall
        ' string, where ShowMemFormation reads the formation number.
        If HexMode > -1 Then
            IsHex = True : Frm = HexForm : MemStr = "M000H"
        Else
            Frm = SquForm : MemStr = "M000."
        End If
        B = sender

        ' A hold of more than 800 ms clears the slot. For example, with Ticks at 10000, a release
        ' at 10900 clears it, while a release at 10500 stores or recalls.
        If Environment.TickCount > Ticks + 800 Then
            B.Background = Brushes.White
            B.Tag = "" : B.ToolTip = "MEMORIZE FORMATION"
        Else
            ' Storing and recalling are refused while a routine executes, a create mode is on, a
            ' module runs or loads, or ReadyToQuit returns False.
            If Exec > 0 Or CrtMode > 0 Or MRun Or MLoad Or Not ReadyToQuit() Then Exit Sub
            If B.Tag.ToString = "" Then
                B.Background = Brushes.NavajoWhite
                ' An empty slot stores MState from its fifth character on, and the tooltip joins
                ' the two trimmed 20-character halves of the formation name.
                B.Tag = Mid(MState, 5)
                MStr = GetFormName(Frm, IsHex)
                B.ToolTip = Trim(Mid(MStr, 1, 20)) & " " & Trim(Mid(MStr, 21, 20))
            Else
                ' A filled slot is recalled as prefix plus stored tag. For example, a tag starting
                ' "0123" gives "M000.0123…", read as formation 12 with arrangement 3.
                MemStr = MemStr & B.Tag.ToString
                If Chat = 2 Then ChatSend("WW0001327" & UserName.PadRight(15) & MemStr & "XYZ") : Exit Sub
                ShowMemFormation(MemStr)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the routine list from a memory string: a header row with the formation name, then
    ''' one row whose tag holds the string from its second character, and then the routine is
    ''' initialized from row 1.
    ''' </summary>
    Private Sub ShowMemFormation(ByVal MStr As String)

        Dim Frm As Integer, IsHex As Boolean, Arr As Integer, ATmp As String = ""
        Dim FigT As String

        ' ResetBackup runs before the list is cleared, so the routine being replaced is kept in
        ' backup slot 0.
        ResetBackup()

        LstRoutine.Items.Clear()
        Frm = CInt(Mid(MStr, 6, 3)) : IsHex = (HexMode > -1)
        If CPMode Then
            ATmp = "2-COUPLE FORMATION"
        Else
            ATmp = GetFormName(Frm, IsHex)
            ATmp = Trim(Mid(ATmp, 1, 20)) & " " & Trim(Mid(ATmp, 21, 20))
        End If
        LstRoutine.Items.Add(New ListItem(0, "", ATmp))
        Select Case HexMode
            Case -1
                If CPMode Then
                    If Frm = 2 Then
                        ATmp = "HOME"
                    Else
                        ATmp = GetFormData(Frm, 41)
                    End If
                Else
                    SquForm = Frm : ReviseArr(Frm, False)
                    ' The arrangement digit at position 9 is 1-based, so a digit of 3 reads
                    ' TempArrC(2).
                    Arr = CInt(Mid(MStr, 9, 1)) : ATmp = Space(3) & GetArrName(TempArrC(Arr - 1)) & "  ARR."
                End If
                FigT = Mid(MStr, 2)
                LstRoutine.Items.Add(New ListItem(0, FigT, ATmp))
                InitRoutine(1)
            Case Else
                ' In hex mode the arrangement digit is taken from position 30 instead of 9.
                HexForm = Frm : Arr = CInt(Mid(MStr, 30, 1)) : ATmp = Space(3) & HexGetFasrName(Arr, "HexRLab") & "  ARR."
                FigT = Mid(MStr, 2) : LstRoutine.Items.Add(New ListItem(0, FigT, ATmp))
                HexInitRoutine(1)
        End Select
        ' When Chat is 1 the new state is echoed to the other side, with the formation as three
        ' digits and the user name padded to 15 characters.
        If Chat = 1 Then
            ChatSend("II" & Format(SquForm, "000") & SelArr & RotB & RotG & BPlace & GPlace & Flipped & UserName.PadRight(15) & "XYZ")
        End If

    End Sub

    Sub RndState(ByVal RndForm As Boolean)

        Dim ItemID As Integer, Rand As Integer, Frm As Integer

        On Error Resume Next

        ' Uses the same guard as RndMouseUp, so randomizing is refused while anything runs or
        ' loads.
        If Exec > 0 Or CrtMode > 0 Or MRun Or MLoad Or Not ReadyToQuit() Then Exit Sub
        Randomize()
        If RndForm Then
' Math.Floor(Count * Rnd()) picks an index from 0 to Count-1. The draw repeats until the chosen
' group's ListItemID is not 1.
L0:         Rand = Math.Floor(ComFGroups.Items.Count * Rnd()) : ItemID = CType(ComFGroups.Items.Item(Rand), ListItem).ListItemID : If ItemID = 1 Then GoTo L0
            ListFGroups(ItemID, 0, 0)    ' Random Formation
            Rand = Math.Floor(ComForms.Items.Count * Rnd()) : Frm = CType(ComForms.Items.Item(Rand), ListItem).ListItemID
            SelectForm(Frm)
            Select Case HexMode
                Case -1
                    SquForm = Frm : ReviseArr(SquForm, True)
                Case Else
                    HexForm = Frm
            End Select
            ' Flipped ends up from 0 to 3.
            Flipped = Math.Floor(4 * Rnd())    ' Flip Random Formation
        End If

        ' IsLoad stays True while the values are set and is lowered just before the state is
        ' shown.
        IsLoad = True : ResetFasr()
        Select Case HexMode
            Case -1
                ' On a square, SelArr runs from 1 to 6, both places from 1 to 4 and both rotations
                ' from 1 to 2. The hex branch below uses 1 to 8, 1 to 6, and combo indexes 0 to 7.
                SelArr = Math.Floor(6 * Rnd()) + 1
                BPlace = Math.Floor(4 * Rnd()) + 1
                GPlace = Math.Floor(4 * Rnd()) + 1
                RotB = Math.Floor(2 * Rnd()) + 1
                RotG = Math.Floor(2 * Rnd()) + 1
                SetFasrLabs("")
                IsLoad = False : ShowState(0, 2)
                ListCalls(0)
                CheckOuts(Frm)
            Case Else
                SelArr = Math.Floor(8 * Rnd()) + 1
                BPlace = Math.Floor(6 * Rnd()) + 1
                GPlace = Math.Floor(6 * Rnd()) + 1
                ComHexBRot.SelectedIndex = Math.Floor(8 * Rnd())
                ComHexGRot.SelectedIndex = Math.Floor(8 * Rnd())
                HexSetState()
                IsLoad = False : HexShowState("", 2)
                ListCalls(0)
        End Select
        If Chat = 1 Then ChatSend("II" & Format(SquForm, "000") & SelArr & RotB & RotG & BPlace & GPlace & Flipped & UserName.PadRight(15) & "XYZ")

    End Sub

    ''' <summary>
    ''' Drops the first two characters of the control name, so an image named BtRoutPrompt
    ''' dispatches "RoutPrompt".
    ''' </summary>
    Private Sub ImgClicked(sender As Object, e As RoutedEventArgs)
        RoutCtrls(Mid(CType(sender, Image).Name, 3))
    End Sub

    Private Sub BtClicked(sender As Object, e As RoutedEventArgs)
        RoutCtrls(Mid(CType(sender, Button).Name, 3))
    End Sub

    Private Sub RoutCtrls(ByVal nme As String)

        Dim SelNum As Integer

        On Error Resume Next

        ' Every toolbar action first resets the stack and the Reps count.
        SetStack(0) : Reps = 0

        Select Case nme
            Case "Modules"
                ModOpen()
            Case "RoutRestore"
                RoutRestore()
                If Chat = 1 Then ChatSyncToClient(-2, "R")
            Case "InsertCall"
                ' Rows 0 and 1 are header rows, so a call can be inserted only with a call row
                ' from index 2 selected.
                If LstRoutine.Items.Count > 2 And LstRoutine.SelectedIndex > 1 Then AppMod(3)
            Case "RemoveCall"
                ' The last two rows follow the calls. With GrdApp hidden, a selection at Count-3,
                ' the final call, is removed directly once the prompt returns MsgCode 4. Earlier
                ' rows go through AppMod(4).
                If LstRoutine.Items.Count > 3 And LstRoutine.SelectedIndex > 1 Then
                    If GrdApp.Visibility <> Visibility.Visible Then
                        If LstRoutine.SelectedIndex = LstRoutine.Items.Count - 3 Then
                            SelNum = LstRoutine.SelectedIndex
                            Msg = "Remove " & Trim(CType(LstRoutine.Items.Item(SelNum), ListItem).ListItemNme.ToString) & "?"
                            CallMessage(2, 12, 3, "RemoveCall", "")
                            If MsgCode = 4 Then LstRoutine.Items.RemoveAt(SelNum) : RoutFinish()
                        ElseIf LstRoutine.SelectedIndex < LstRoutine.Items.Count - 3 Then
                            AppMod(4)
                        End If
                    Else
                        AppMod(4)
                    End If
                End If
            Case "RoutStop"
                RoutStop()
            Case "RoutTop"
                If Chat = 2 Then ChatSend("WW0001307" & UserName.PadRight(15) & "XYZ") : Exit Sub
                RoutTop()
            Case "RoutBack"
                If Chat = 2 Then ChatSend("WW0001306" & UserName.PadRight(15) & "XYZ") : Exit Sub
                RoutBack()
            Case "RoutFwd"
                If Chat = 2 Then ChatSend("WW0001312" & UserName.PadRight(15) & "XYZ") : Exit Sub
                RoutFwd(0)
            Case "RoutRun"
                If Chat = 2 Then ChatSend("WW0001304" & UserName.PadRight(15) & "XYZ") : Exit Sub
                RoutRun()
            Case "RoutClear"
                RoutClear()
            Case "RoutCopy"
                RoutCopy()
            Case "RoutCrop"
                RoutCrop()
            Case "RoutSave"
                ' Saving is refused with a beep when Licensed is 0.
                If Licensed = 0 Then VBeep(5) : Exit Sub
                Immune = True
                ' The Routines window's square or hex option is set to match HexMode before it
                ' lists routines, with Immune held True only during that change.
                If HexMode = -1 Then Routines.OptSelectSquare.IsChecked = True Else Routines.OptSelectHex.IsChecked = True
                Immune = False
                Routines.ShowRoutines()
                RoutSave()
            Case "RoutPrompt"
                ' Toggles between "Yes" and "" and swaps the image to match; any other tag value
                ' is left alone.
                Select Case BtRoutPrompt.Tag.ToString
                    Case "Yes"
                        BtRoutPrompt.Tag = ""
                        BtRoutPrompt.Source = ImgBlank.Source
                    Case ""
                        BtRoutPrompt.Tag = "Yes"
                        BtRoutPrompt.Source = ImgCheck.Source
                End Select
        End Select

    End Sub

    ''' <summary>
    ''' Empties the routine list and resets all per-routine state to a "New Routine", backing up the
    ''' old list first if it held call rows.
    ''' </summary>
    Public Sub RoutReset()

        On Error Resume Next

        If LstRoutine.Items.Count > 2 Then ResetBackup()
        If BtRoutRestore.Tag.ToString = "-1" Then BackInd = -1
        BackInd = -1
        LbRoutMsg.Visibility = Visibility.Hidden

        Exec = 0 : MLoad = False : RunOn(False) : PlayMod = False
        RMode = 0 : MAppIns = 0
        BtInsertCall.Source = ImgLarger.Source : BtInsertCall.Tag = "" : GrdModules.Tag = "" : InsCall = 0
        ' IsLoad covers the clearing so that the selection handler ignores it.
        IsLoad = True : LstRoutine.Items.Clear() : LstRoutine.Background = Brushes.White
        LbBeats.Content = "0" : LbBeats.Tag = ""
        BoxRoutine.Text = "" : BoxRoutine.Tag = "" : MState = "" : SaveFlag(False) : LastActName = ""
        BoxRoutine.Text = "New Routine" : BoxRoutine.Tag = "" : BtRoutOpen.Tag = ""
        SetModItems() : GrdModules.Visibility = Visibility.Hidden
        IsLoad = False : If AsymIsOn() Or GrdAsym.Visibility = Visibility.Visible Then YCode() : YCalls(SquForm)
        SplitCodeStart = "" : SPLEnds = "" : SPLMode = False

    End Sub

    ''' <summary>
    ''' Keeps only backup slot 0. An unmatched routine with call rows is copied into it, because
    ''' BackInd starts at -1 and RoutBackup advances to 0. Slots 1 to 5 are then emptied. Tag "9"
    ''' tells RoutRestore that slot 0 holds a routine to bring back.
    ''' </summary>
    Public Sub ResetBackup()

        On Error Resume Next

        BackInd = -1
        If RoutIsBacked(-1) < 0 Then
            RoutBackup()
        Else
            If BackList(0).Count > 0 Then BackInd = 0 Else BackList(0).Clear()
        End If
        For FgNum = 1 To 5
            BackList(FgNum).Clear()
        Next
        If BackInd = -1 Then BtRoutRestore.Tag = "-1" Else BtRoutRestore.Tag = "9"

    End Sub

    ''' <summary>
    ''' Joins the ListItemNme of every row whose ListItemID is above 0 and compares that with the
    ''' same join for each slot. It returns the matching slot, -9 if none match, or -1 when the list
    ''' has two rows or fewer. A negative id searches slots 0 to 5, and any other id searches only
    ''' that slot.
    ''' </summary>
    Private Function RoutIsBacked(ByVal id As Integer) As Integer

        Dim RoutTmp As String = "", StackTmp As String = "", isl As Integer, isf As Integer, i As Integer

        On Error Resume Next

        If id < 0 Then isl = 0 : isf = 5 Else isl = id : isf = id
        If LstRoutine.Items.Count > 2 Then
            For i = 0 To LstRoutine.Items.Count - 1
                If CType(LstRoutine.Items.Item(i), ListItem).ListItemID > 0 Then RoutTmp = RoutTmp & CType(LstRoutine.Items.Item(i), ListItem).ListItemNme
            Next
            For FgNum = isl To isf
                StackTmp = ""
                For i = 0 To BackList(FgNum).Count - 1
                    If BackList(FgNum).Item(i).ListItemID > 0 Then StackTmp = StackTmp & BackList(FgNum).Item(i).ListItemNme
                Next
                If RoutTmp = StackTmp Then RoutIsBacked = FgNum : Exit Function
            Next
            RoutIsBacked = -9
        Else
            RoutIsBacked = -1
        End If

    End Function

    Private Sub RoutRestore()

        Dim FTmp As Integer, i As Integer, RMax As Integer, ItemTag As String, l As Integer, n As Integer, RTag As Integer

        On Error Resume Next

        ' Multiple selection is turned off under IsLoad so that the switch does not run the
        ' selection handler.
        If LstRoutine.SelectionMode = SelectionMode.Multiple Then IsLoad = True : LstRoutine.SelectionMode = SelectionMode.Single : IsLoad = False
        RTag = CInt(BtRoutRestore.Tag.ToString)
        Select Case RTag
            ' Tag 9 restores slot 0 straight into the list and then empties it, leaving BackInd
            ' and the tag at -1.
            Case 9
                IsLoad = True : LstRoutine.Items.Clear() : IsLoad = False
                For i = 0 To BackList(0).Count - 1
                    LstRoutine.Items.Add(New ListItem(BackList(0).Item(i).ListItemID, BackList(0).Item(i).ListItemTag, BackList(0).Item(i).ListItemNme))
                Next
                BackList(0).Clear() : BtRoutRestore.Tag = "-1" : BackInd = -1
                BoxRoutine.Text = "New Routine" : BoxRoutine.Tag = "" : BtRoutOpen.Tag = "" : IsLoad = False : LstRoutine.SelectedIndex = 2
        End Select
        ' Picks the slot to start from. An unsaved routine is backed up first, and the search
        ' starts one slot behind it. A matched slot k starts at k-1.
        FTmp = RoutIsBacked(-1)
        Select Case FTmp
            Case -9
                RoutBackup()
                RMax = BackInd - 1
            Case -1
                If RTag > -1 Then RMax = RTag - 1 Else Exit Sub
            Case Else
                RMax = FTmp - 1
        End Select
        If RMax < 0 Then RMax = 5
        ' Walks all six slots backward with wrap-around. For example, RMax 1 visits 1, 0, 5, 4, 3,
        ' 2, and the first non-empty slot that differs from the current list wins.
        For FTmp = RMax To RMax - 5 Step -1
            n = FTmp : If n < 0 Then n = n + 6
            If BackList(n).Count > 0 And RoutIsBacked(n) <= -1 Then
                ' Under Chat 2 the slot's call-row tags, each prefixed with "M", are sent instead
                ' of being restored.
                If Chat = 2 Then
                    ItemTag = ""
                    For i = 1 To BackList(n).Count - 3
                        ItemTag = ItemTag & "M" & BackList(n).Item(i).ListItemTag
                    Next
                    ChatSend("LLR" & UserName.PadRight(15) & "002" & ItemTag & "XYZ") : Exit Sub
                End If
                IsLoad = True : LstRoutine.Items.Clear() : IsLoad = False
                For l = 0 To BackList(n).Count - 1
                    LstRoutine.Items.Add(New ListItem(BackList(n).Item(l).ListItemID, BackList(n).Item(l).ListItemTag, BackList(n).Item(l).ListItemNme))
                Next
                ' The tag is set to the restored slot, so the next restore continues further back.
                AppFinish() : BtRoutRestore.Tag = CStr(n) : IsLoad = False : LstRoutine.SelectedIndex = 2 : Exit For
            End If
        Next
        IsLoad = False

    End Sub

    ''' <summary>
    ''' Keeps a ring of six slots. BackInd advances and wraps from 5 to 0, overwriting that slot
    ''' with new ListItem copies of every row.
    ''' </summary>
    Public Sub RoutBackup()

        On Error Resume Next

        If LstRoutine.Items.Count > 2 Then
            BackInd = BackInd + 1
            If BackInd > 5 Then BackInd = 0
            BackList(BackInd).Clear()
            For i = 0 To LstRoutine.Items.Count - 1
                BackList(BackInd).Add(New ListItem(CType(LstRoutine.Items.Item(i), ListItem).ListItemID, CType(LstRoutine.Items.Item(i), ListItem).ListItemTag, CType(LstRoutine.Items.Item(i), ListItem).ListItemNme))
            Next
            BtRoutRestore.Tag = CStr(BackInd)
        End If

    End Sub

    Public Sub LoadChoreo(ByVal ModID As Integer)

        On Error Resume Next

        Routines.LoadRoutine(ModID, True) : Routines.ShowInMain(ModID, True)

    End Sub

    Private Sub LstRoutine_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs) Handles LstRoutine.PreviewMouseDown

        Dim RNum As Integer, li As ListBoxItem

        On Error Resume Next

        ' A click while in multiple selection only returns the list to single selection with
        ' nothing selected.
        If LstRoutine.SelectionMode = SelectionMode.Multiple Then LstRoutine.SelectionMode = SelectionMode.Single : LstRoutine.SelectedIndex = -1 : Exit Sub
        If Chat = 2 Then
            For RNum = 0 To LstRoutine.Items.Count - 1
                ' Under Chat 2, the row under the mouse is found through its generated container.
                ' Its index is sent as three digits, and the event is marked handled so that the
                ' local selection stays as it is.
                li = LstRoutine.ItemContainerGenerator.ContainerFromIndex(RNum)
                If Not IsNothing(li) Then
                    If li.IsMouseOver Then ChatSend("RR" & Format(RNum, "000") & UserName.PadRight(15) & "XYZ") : e.Handled = True : Exit Sub
                End If
            Next
        End If

    End Sub

    Private Sub LstRoutine_SelectionChanged(sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles LstRoutine.SelectionChanged

        Dim LineNum As Integer, FTmp As Integer, FormStr As String = "", SavedState As String = "", Lin As Integer

        On Error Resume Next

        ' Changes made under IsLoad, or during execution or module loading, are ignored. This also
        ' stops the index corrections below from re-entering the handler.
        If IsLoad Or Exec > 0 Or MLoad Then Exit Sub
        If LstRoutine.SelectionMode = SelectionMode.Multiple Then LstRoutine.SelectionMode = SelectionMode.Single
        If LstRoutine.SelectedIndex = -1 Then Exit Sub
        If Chat = 1 And Not ChatBlock Then ChatSend("RR" & Format(LstRoutine.SelectedIndex, "000") & UserName.PadRight(15) & "XYZ")
        If LstRoutine.Items.Count < 2 Then Exit Sub
        RoutFinish()

        IsLoad = True
        ' Header rows 0 and 1 cannot stay selected, so the selection moves to the first call row,
        ' or to none if there is no call row.
        If LstRoutine.SelectedIndex < 2 Then
            If LstRoutine.Items.Count < 3 Then LstRoutine.SelectedIndex = -1 Else LstRoutine.SelectedIndex = 2
        End If
        If LstRoutine.SelectedIndex = LstRoutine.Items.Count - 1 Then
            If CType(LstRoutine.Items.Item(LstRoutine.Items.Count - 2), ListItem).ListItemTag.ToString = "" Then LstRoutine.SelectedIndex = LstRoutine.Items.Count - 2
        End If
        IsLoad = False
        LastActName = ""

        Lin = LstRoutine.SelectedIndex
        If Lin > -1 Then
            ' Rows whose name starts with "MN", or that follow a "  [TO] " row, get no scroll
            ' range and skip the silent revision.
            If Mid(CType(LstRoutine.Items.Item(Lin), ListItem).ListItemNme.ToString, 1, 2) = "MN" Or Mid(CType(LstRoutine.Items.Item(Lin - 1), ListItem).ListItemNme.ToString, 1, 7) = "  [TO] " Then
                DrawScroll.Maximum = 0 : DDDWindow.DDDScroll.Maximum = 0 : GoTo L1
            End If
        End If

        If Lin > 1 Then
            FormStr = CType(LstRoutine.Items.Item(Lin - 1), ListItem).ListItemTag.ToString : FTmp = CInt(Mid(FormStr, 1, 3))
            ' The first three characters of the previous row's tag give the formation number, and
            ' 0 or 997 disables scrolling.
            If FTmp = 0 Or FTmp = 997 Then DrawScroll.Maximum = 0 : DDDWindow.DDDScroll.Maximum = 0 : GoTo L1
            ' The silent revision runs only for inner call rows, with the explore grid hidden and
            ' FlowNum at -1.
            If Lin > 1 And Lin < LstRoutine.Items.Count - 2 And GrdExplore.Visibility <> Visibility.Visible And FlowNum = -1 Then
                ' MState is saved in SavedState before RevRout and put back afterwards, so the
                ' formation on display is unchanged.
                SavedState = MState : RevSilent = True : RevRout()
                IsLoad = True  ' without this line the zero position gets confused with the last position
                LstRoutine.SelectedIndex = Lin : DrawScroll.Value = 0 : IsLoad = False ' and this line fixes the problem
                MState = SavedState : RevSilent = False : RMode = 0 ' what was originally illustrated ' RMode = 0 = Illustrating formation
            End If
        End If
L1:     If Lin > LstRoutine.Items.Count - 3 Then DrawScroll.Maximum = 0 : DDDWindow.DDDScroll.Maximum = 0

        If Lin > 1 Then
            ' Each row's starting state is stored in the tag of the row above it, so MState comes
            ' from row Lin-1. A "Z" in its fourth character uses ZInitMod.
            MState = CType(LstRoutine.Items.Item(Lin - 1), ListItem).ListItemTag.ToString
            Select Case HexMode
                Case -1
                    Select Case Mid(MState, 4, 1)
                        Case "Z" : ZInitMod(Lin - 1)
                        Case Else : InitRoutine(Lin - 1)
                    End Select
                Case Else : HexInitRoutine(Lin - 1)
            End Select
            MInit = True : DrawScroll.IsEnabled = True
            LbBeats.Content = GetRoutineBeats(Lin - 1)
        End If
        ' GrdModules.Tag keeps the selected index as text.
        GrdModules.Tag = CStr(Lin)

    End Sub

End Class
