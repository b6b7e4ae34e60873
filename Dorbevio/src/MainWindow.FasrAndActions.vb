' Keeps the caller setup panel and the action labels of the main window in step with shared
' fields, then refreshes the call list. Setup clicks enter through Fasr, which either forwards
' them over chat or passes a letter and a number to FasrClick. FasrClick stores the value or
' rewrites VTag through SetAffiliation, repaints through SetFasrLabs or HexSetFasrLabs, and
' relists calls unless Immune, MLoad, MRun or RMode 1 blocks it. Action clicks go through ActLabs
' to ActClick, which edits ActCol before SyncALabs and relisting. ResetFasr sets Immune so its
' chain of FasrClick calls skips each refresh.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media


Partial Public Class MainWindow
    Inherits Window

    Private Sub SetCallGroups()
        ' Set Call List to Current Call Group Profile

        On Error Resume Next

        ' CallGroups is a nine-character flag string with one position per call group. It starts
        ' with positions 6 and 9 set, and the Mid statements below overwrite single characters in
        ' place. Positions 3 and 4 are set together only when both PLUS and the advance box are
        ' checked, and position 5 is left at "0" by this method.
        CallGroups = "000001001"
        If ChkMS.IsChecked Then Mid(CallGroups, 1, 1) = "1"
        If ChkPLUS.IsChecked Then Mid(CallGroups, 2, 1) = "1"
        If ChkPLUS.IsChecked And AdvanceCallsCheckBox.IsChecked Then Mid(CallGroups, 3, 2) = "11"
        If ChkExtra.IsChecked Then Mid(CallGroups, 7, 1) = "1"
        If ChkCustom.IsChecked Then Mid(CallGroups, 8, 1) = "1"

        ' The main setup and the short list are rebuilt first. LastListCalls is then cleared
        ' before ListCalls(-1), the same pairing FasrClick uses before it relists.
        ConfigureMain()
        LoadShortList()
        LastListCalls = ""
        ListCalls(-1)

        If VoiceLoaded Then ToWinVoice("calls")
        GrdCalls.Visibility = Visibility.Visible

    End Sub

    ''' <summary>
    ''' Click handler for the action labels. Outside chat mode 2 the click is applied locally with
    ''' Mode 1, which normally recomputes ActCode. The chat message is built only after that, so in
    ''' chat mode 1 it carries the new code and the action as two digits: action 7 gives "AA" &amp;
    ''' ActCode &amp; "07".
    ''' </summary>
    Private Sub ActLabs(sender As Object, e As RoutedEventArgs)

        Dim act As Integer

        On Error Resume Next
        ' If the source is not a Label, the cast and the Tag read fail under Resume Next and act
        ' keeps its default 0, so the click is handled as action 0.
        Dim LBl As Label = e.Source
        ' The action number is the label's Tag, the n of the ALab<n> name it is also registered
        ' under, so ALab12 gives 12. The string is converted implicitly to Integer.
        act = LBl.Tag
        ' In chat mode 2 every action except 20 is handed to ChatActClick instead of being
        ' applied. Action 20 always takes the local path.
        If Chat = 2 And Not act = 20 Then
            ChatActClick(act)
        Else
            SetStack(0)
            ActClick(act, 1)
            If Chat = 1 Then ChatSend("AA" & ActCode & Format(act, "00"))
        End If

    End Sub

    Private Sub LbEditor_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles LbEditor.MouseDown

        On Error Resume Next
        ' Or does not short-circuit in VB, so ReadyToQuit() is evaluated on every click even when
        ' HexMode, IsLoad or Chat already block the editor. The editor opens only in square mode
        ' (HexMode = -1), with nothing loading and no chat.
        If HexMode > -1 Or IsLoad Or Not ReadyToQuit() Or Chat > 0 Then Return
        ' FloorMode is reset and applied before the editor is shown.
        FloorMode = 0
        SetFloorMode()
        CallEditor.ShowCallEditor()
        CallEditor.Visibility = Visibility.Visible
        HidePanels()

    End Sub

    Private Sub LbMusic_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles LbMusic.MouseDown

        On Error Resume Next
        ' The player is loaded before it is shown, and the other panels are hidden afterwards.
        MP3Player.LoadMP3Player()
        MP3Player.Show()
        HidePanels()

    End Sub

    ''' <summary>
    ''' Paints the label named prefix plus id with GetColor(col), so "ALab" and 5 give ALab5. It
    ''' also records col in the color array for that prefix, so ActCol and the Hex*Col arrays mirror
    ''' what is painted. If the label is not found, the failed assignment resumes at the next
    ''' statement and the array is still updated. An unknown prefix only repaints.
    ''' </summary>
    Private Sub SetLabCol(nme As String, id As Integer, col As Integer)

        Dim Lab As Label

        On Error GoTo ENDIT

        Lab = GrdMain.FindName(nme & id)
        Lab.Background = GetColor(col)

        Select Case nme

            Case "ALab"

                ActCol(id) = col

            Case "HexALab"

                HexACol(id) = col

            Case "HexCLab"

                HexCCol(id) = col

            Case "HexSLab"

                HexSCol(id) = col

            Case "HexZLab"

                HexZCol(id) = col

            Case Else

        End Select

        Exit Sub

ENDIT:

        Resume Next

    End Sub

    ''' <summary>
    ''' Works like SetLabCol but for the Tag. The label always takes the tag, and for the three Hex
    ''' prefixes listed the matching array does too. An "ALab" or "HexSLab" tag is set on the label
    ''' only.
    ''' </summary>
    Private Sub SetLabTag(nme As String, id As Integer, tag As String)

        Dim Lab As Label

        On Error GoTo ENDIT

        Lab = GrdMain.FindName(nme & id)
        Lab.Tag = tag

        Select Case nme

            Case "HexALab"

                HexATag(id) = tag

            Case "HexCLab"

                HexCTag(id) = tag

            Case "HexZLab"

                HexZTag(id) = tag

            Case Else

        End Select

        Exit Sub

ENDIT:

        Resume Next

    End Sub

    ''' <summary>
    ''' Returns the label's Tag as text. If the label is missing or its Tag is Nothing, the failing
    ''' line is skipped and the function ends with its default String value, Nothing.
    ''' </summary>
    Private Function GetLabTag(nme As String, id As Integer) As String

        Dim Lab As Label

        On Error GoTo ENDIT
        Lab = GrdMain.FindName(nme & id)
        GetLabTag = Lab.Tag.ToString

        Exit Function

ENDIT:

        Resume Next

    End Function

    Private Sub Fasr(sender As Object, e As RoutedEventArgs)

        Dim LName As String
        Dim LBl As Label

        On Error Resume Next
        LBl = sender
        ' Is compares references, so the click is ignored only when the label still holds the very
        ' brush object that GetColor(2) returns. This is how an already selected label is skipped.
        If LBl.Background Is GetColor(2) Then Return
        LName = LBl.Name
        ' In chat mode 2 the click is only sent, not applied. The message is "FF", the first
        ' letter, the last character, the user name padded to 15 characters, then "XYZ". SLab4 for
        ' user "Ann" gives "FFS4Ann", twelve spaces and "XYZ". PadRight does not shorten longer
        ' names.
        If Chat = 2 Then
            ChatSend("FF" & Mid(LName, 1, 1) & Right(LName, 1) & UserName.PadRight(15) & "XYZ")
            Return
        End If
        Select Case Mid(LName, 1, 1)

            Case "L"
                Return
            Case "H"
                ' Hex labels carry their group letter at position 4 and the number from position 8
                ' on, so "HexSLab12" gives "S" and 12. Unlike the square labels, the number can
                ' have several digits. Hex clicks are not sent over chat.
                FasrClick(Mid(LName, 4, 1), Mid(LName, 8), True)
            Case Else
                ' In chat mode 1 the click is broadcast and then still applied locally.
                If Chat = 1 Then
                    ChatSend("FF" & Mid(LName, 1, 1) & Right(LName, 1) & UserName.PadRight(15) & "XYZ")
                End If
                ' Square labels carry the letter at position 1 and the number as the last
                ' character, so "SLab4" gives "S" and 4 and "RowLabel3" gives "R" and 3.
                FasrClick(Mid(LName, 1, 1), Right(LName, 1), True)

        End Select

    End Sub

    ''' <summary>
    ''' Toggles the setup panel for the current mode and flips the arrow image between ImgUp (shown)
    ''' and ImgDown (hidden). HexMode -1 uses the square panel, any other value up to 1 uses the hex
    ''' panel, and a value above 1 hides both. A Collapsed panel counts as shown and gets hidden.
    ''' </summary>
    Private Sub ImgFasr_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles ImgFasr.MouseDown

        On Error Resume Next
        If HexMode > 1 Then
            GrdHexFasr.Visibility = Visibility.Hidden
            GrdFasr.Visibility = Visibility.Hidden
            Return
        End If
        Select Case HexMode
            Case -1
                GrdHexFasr.Visibility = Visibility.Hidden
                Select Case GrdFasr.Visibility
                    Case Visibility.Hidden
                        GrdFasr.Visibility = Visibility.Visible
                        ImgFasr.Source = ImgUp.Source
                    Case Else
                        GrdFasr.Visibility = Visibility.Hidden
                        ImgFasr.Source = ImgDown.Source
                End Select
            Case Else
                GrdFasr.Visibility = Visibility.Hidden
                Select Case GrdHexFasr.Visibility
                    Case Visibility.Hidden
                        GrdHexFasr.Visibility = Visibility.Visible
                        ImgFasr.Source = ImgUp.Source
                    Case Else
                        GrdHexFasr.Visibility = Visibility.Hidden
                        ImgFasr.Source = ImgDown.Source
                End Select
        End Select

    End Sub

    ''' <summary>
    ''' Public entry for applying one setup choice, given as a group letter and a number.
    ''' LastListCalls is cleared first, even for "L", which then returns at once. "S" values 1 and 2
    ''' set RotB directly, while 3 and 4 set RotG to 1 and 2; other S values change nothing. "W" is
    ''' routed to SetAffiliation rather than stored.
    ''' </summary>
    Public Sub FasrClick(nme As String, i As Integer, SetLabel As Boolean)

        On Error Resume Next
        LastListCalls = ""

        Select Case nme

            Case "L"

                Return

            Case "R"

                SelArr = i

            Case "F"

                Flipped = i

            Case "S"

                Select Case i

                    Case 1, 2

                        RotB = i

                    Case 3, 4

                        RotG = i - 2

                End Select

            Case "B"

                BPlace = i

            Case "G"

                GPlace = i

            Case "W"

                SetAffiliation(i)

        End Select

        ' Only the group just changed is repainted, and nothing is repainted while MRun is set.
        ' Callers pass SetLabel False to repaint later in one pass.
        If SetLabel And Not MRun Then
            If HexMode = -1 Then
                SetFasrLabs(nme)
            Else
                HexSetFasrLabs(nme)
            End If
        End If

        ' The state display and call list refresh only when Immune, MLoad and MRun are all off and
        ' RMode is not 1. The hex path recomputes state with HexSetState before showing it. Both
        ' paths relist with ListCalls(-1) and then run CheckOuts on the mode's form.
        If Not Immune And Not MLoad And Not MRun Then

            If Not RMode = 1 Then

                Select Case HexMode

                    Case -1
                        ShowState(0, 0)
                        ListCalls(-1)
                        CheckOuts(SquForm)
                    Case Else
                        HexSetState()
                        HexShowState("", 0)
                        ListCalls(-1)
                        CheckOuts(HexForm)

                End Select


            End If
        End If

    End Sub

    Private Sub ResetFasr()

        ' Initialize Caller Fusion Assembly Display Labels and program

        On Error Resume Next
        ' Immune stays True while the defaults are applied, so each FasrClick skips the refresh.
        ' The labels are painted once at the end by SetFasrLabs("") or HexSetFasrLabs(""). Under
        ' Resume Next, a failure in between does not skip the reset of Immune at the end.
        Immune = True
        FasrClick("R", NormArr, False)
        FasrClick("F", 0, False)
        FasrClick("B", 1, False)
        FasrClick("G", 1, False)
        Select Case HexMode

            Case -1

                ' Affiliation is set directly here, so SetAffiliation and its VTag rewrite do not
                ' run during a reset. Entries 1 and 5 start selected.
                Affiliation(1) = True
                Affiliation(2) = False
                Affiliation(3) = False
                Affiliation(4) = False
                Affiliation(5) = True
                Affiliation(6) = False
                Affiliation(7) = False
                Affiliation(8) = False
                ' "S" 1 gives RotB 1, and "S" 3 gives RotG 1.
                FasrClick("S", 1, False)
                FasrClick("S", 3, False)

                ActCol(17) = 1
                GSwap = 0

                SetFasrLabs("")
                ' Mode 0 lets ActClick apply action 0 and sync the action labels without relisting
                ' calls, since relisting only happens for Mode 1.
                ActClick(0, 0)

            Case Else

                ComHexBRot.SelectedIndex = 0
                ComHexGRot.SelectedIndex = 0
                HexSetFasrLabs("")
                HexActClick(0, False)

        End Select

        Immune = False

    End Sub

    ''' <summary>
    ''' Moves one member of the four-slot affiliation and rewrites the hundreds digit of the
    ''' affected VTag entries, whose thousands digit must be 2 (values 2000 to 2999). The last two
    ''' digits are always kept. Inputs 1 to 4 name the slot directly, and inputs 5 to 8 name the
    ''' second row, which is offset by one slot.
    ''' </summary>
    Private Sub SetAffiliation(i As Integer)

        ' Maintains Caller Fusion Assembly Display
        Dim PrevMbr As Integer
        Dim FutMbr As Integer
        Dim MaxAff As Integer
        Dim CenMbr As Integer
        Dim OldMbr As Integer
        Dim NewMbr As Integer
        Dim DancerIx As Integer
        Dim Adj As Integer
        Dim Fut As Integer

        On Error Resume Next
        Select Case i

            Case Is < 5

                ' PrevMbr is the first set slot among Affiliation(1..4). If none is set it stays
                ' 0, and no VTag entry matches below.
                CenMbr = i
                For DancerIx = 1 To 4
                    If Affiliation(DancerIx) Then
                        PrevMbr = DancerIx
                        Exit For
                    End If
                Next DancerIx

            Case Is > 4

                ' For the second row, 5 to 8 become 1 to 4 and then shift by one with wraparound,
                ' so 5 gives slot 2 and 8 gives slot 1. PrevMbr is found the same way:
                ' Affiliation(8) set gives 4 + 1, wrapped to 1.
                i = i - 4
                CenMbr = i + 1
                If CenMbr > 4 Then CenMbr = CenMbr - 4

                For DancerIx = 1 To 4

                    If Affiliation(DancerIx + 4) Then
                        PrevMbr = DancerIx + 1
                        If PrevMbr > 4 Then PrevMbr = PrevMbr - 4
                        Exit For
                    End If

                Next DancerIx

        End Select

        ' Defines New Affiliation

        For DancerIx = 1 To 8

            ' Fut is VTag divided by 100, so the test checks for thousands digit 2 and a hundreds
            ' digit equal to PrevMbr. 2315 passes when PrevMbr is 3.
            Fut = Int(VTag(DancerIx) / 100)


            If Int(Fut / 10) = 2 And Fut - Int(Fut / 10) * 10 = PrevMbr Then

                ' Formula: VTag(DancerIx) = 2000 + (100 * CenMbr) + (VTag(DancerIx) - (Int(VTag(DancerIx) / 100) * 100))

                Adj = VTag(DancerIx) - Int(VTag(DancerIx) / 100) * 100
                ' The first matching dancer gets hundreds digit CenMbr, so 2315 with CenMbr 1
                ' becomes 2115. The dancer four places on, wrapping within 1 to 8, gets CenMbr + 2
                ' wrapped within 1 to 4, so 3 gives 1. Only one pair is changed.
                NewMbr = 2000 + (100 * CenMbr) + Adj
                VTag(DancerIx) = NewMbr
                OldMbr = DancerIx + 4
                If OldMbr > 8 Then OldMbr = OldMbr - 8
                MaxAff = CenMbr + 2
                If MaxAff > 4 Then MaxAff = MaxAff - 4
                Adj = VTag(OldMbr) - Int(VTag(OldMbr) / 100) * 100
                NewMbr = 2000 + (100 * MaxAff) + Adj
                VTag(OldMbr) = NewMbr
                Exit For

            End If

        Next DancerIx

        ' Cleans Up Rest of Affiliation

        For DancerIx = OldMbr + 1 To OldMbr + 3

            ' Walks the three dancers after OldMbr, wrapping past 8, and rewrites the first one
            ' still in the 2000 range plus its opposite. FutMbr steps one slot from MaxAff in the
            ' direction RotG gives (1 up, 2 down, wrapping); with any other RotG it keeps its
            ' previous value. With OldMbr 6, MaxAff 3 and RotG 1, dancers 7, 8 and 1 are checked;
            ' if 7 qualifies it gets 4, and dancer 3 gets 4 + 2 wrapped to 2.
            Fut = DancerIx

            If Fut > 8 Then Fut = Fut - 8

            If Int(VTag(Fut) / 1000) = 2 Then

                Select Case RotG

                    Case 1

                        FutMbr = MaxAff + 1

                        If FutMbr > 4 Then FutMbr = FutMbr - 4

                    Case 2

                        FutMbr = MaxAff - 1

                        If FutMbr < 1 Then FutMbr = FutMbr + 4

                End Select

                Adj = VTag(Fut) - Int(VTag(Fut) / 100) * 100
                NewMbr = 2000 + (100 * FutMbr) + Adj
                VTag(Fut) = NewMbr

                ' Alternate Mbr

                Fut = Fut + 4

                ' Check Rollover

                If Fut > 8 Then Fut = Fut - 8
                FutMbr = FutMbr + 2
                If FutMbr > 4 Then FutMbr = FutMbr - 4

                Adj = VTag(Fut) - Int(VTag(Fut) / 100) * 100
                NewMbr = 2000 + (100 * FutMbr) + Adj
                VTag(Fut) = NewMbr

                Exit For

            End If

        Next DancerIx

        ' Redefine Affiliation

        GetRot()
        ' GetRot and GetPartner run last so they see every VTag change made above.
        GetPartner()

    End Sub

    ''' <summary>
    ''' Repaints the setup groups: x names one group, and "" repaints all of them. Each group is
    ''' first reset to GetColor(1), then the label matching the stored field is set to GetColor(2).
    ''' A value outside the group's range leaves every label unselected. Flipped runs from 0 to 3,
    ''' while the others start at 1.
    ''' </summary>
    Private Sub SetFasrLabs(x As String)

        Dim i As Integer
        Dim MLab As Label

        On Error Resume Next
        If x = "" Or x = "R" Then
            RowLabel1.Background = GetColor(1)
            RowLabel2.Background = GetColor(1)
            RowLabel3.Background = GetColor(1)
            RowLabel4.Background = GetColor(1)
            RowLabel5.Background = GetColor(1)
            RowLabel6.Background = GetColor(1)


            Select Case SelArr

                Case 1

                    RowLabel1.Background = GetColor(2)

                Case 2

                    RowLabel2.Background = GetColor(2)

                Case 3

                    RowLabel3.Background = GetColor(2)

                Case 4

                    RowLabel4.Background = GetColor(2)

                Case 5

                    RowLabel5.Background = GetColor(2)

                Case 6

                    RowLabel6.Background = GetColor(2)

            End Select

        End If

        If x = "" Or x = "F" Then

            FLab0.Background = GetColor(1)
            FLab1.Background = GetColor(1)
            FLab2.Background = GetColor(1)
            FLab3.Background = GetColor(1)

            Select Case Flipped

                Case 0

                    FLab0.Background = GetColor(2)

                Case 1

                    FLab1.Background = GetColor(2)

                Case 2

                    FLab2.Background = GetColor(2)

                Case 3

                    FLab3.Background = GetColor(2)

            End Select

        End If

        If x = "" Or x = "S" Then

            ' A RotB or RotG of 0 paints both of its labels with GetColor(0) and marks the group's
            ' setting label LightSalmon. A value of 1 or 2 highlights one label and restores
            ' LightGray.
            Select Case RotB

                Case 0

                    SLab1.Background = GetColor(0)
                    SLab2.Background = GetColor(0)
                    BaseSettingLabel.Background = Brushes.LightSalmon

                Case 1

                    SLab1.Background = GetColor(2)
                    SLab2.Background = GetColor(1)
                    BaseSettingLabel.Background = Brushes.LightGray

                Case 2

                    SLab1.Background = GetColor(1)
                    SLab2.Background = GetColor(2)
                    BaseSettingLabel.Background = Brushes.LightGray

            End Select

            Select Case RotG

                Case 0

                    SLab3.Background = GetColor(0)
                    SLab4.Background = GetColor(0)
                    GainSettingLabel.Background = Brushes.LightSalmon

                Case 1

                    SLab3.Background = GetColor(2)
                    SLab4.Background = GetColor(1)
                    GainSettingLabel.Background = Brushes.LightGray

                Case 2

                    SLab3.Background = GetColor(1)
                    SLab4.Background = GetColor(2)
                    GainSettingLabel.Background = Brushes.LightGray

            End Select

        End If

        If x = "" Or x = "B" Then

            BLab1.Background = GetColor(1)
            BLab2.Background = GetColor(1)
            BLab3.Background = GetColor(1)
            BLab4.Background = GetColor(1)


            Select Case BPlace

                Case 1

                    BLab1.Background = GetColor(2)

                Case 2

                    BLab2.Background = GetColor(2)

                Case 3

                    BLab3.Background = GetColor(2)

                Case 4

                    BLab4.Background = GetColor(2)

            End Select

        End If

        If x = "" Or x = "G" Then

            GLab1.Background = GetColor(1)
            GLab2.Background = GetColor(1)
            GLab3.Background = GetColor(1)
            GLab4.Background = GetColor(1)


            Select Case GPlace

                Case 1

                    GLab1.Background = GetColor(2)

                Case 2

                    GLab2.Background = GetColor(2)

                Case 3

                    GLab3.Background = GetColor(2)

                Case 4

                    GLab4.Background = GetColor(2)

            End Select

        End If

        If x = "" Or x = "W" Then

            WLab1.Background = GetColor(1)
            WLab2.Background = GetColor(1)
            WLab3.Background = GetColor(1)
            WLab4.Background = GetColor(1)
            WLab5.Background = GetColor(1)
            WLab6.Background = GetColor(1)
            WLab7.Background = GetColor(1)
            WLab8.Background = GetColor(1)


            ' Several affiliation labels can be highlighted at once, one for each True entry. They
            ' are looked up by name in GrdFasr.
            For i = 1 To 8

                If Affiliation(i) Then
                    MLab = GrdFasr.FindName("WLab" & i)
                    MLab.Background = GetColor(2)
                End If

            Next i

        End If

    End Sub

    ''' <summary>
    ''' Updates ActCol, the color index of each action label as SetLabCol records it, for a click on
    ''' action ix. A 2 marks a selected action and a 1 an unselected one. An entry of 0 is never
    ''' changed by the reset loops, and a click on it does nothing. After the update the labels are
    ''' synced, and for Mode 1 ActCode is recomputed and calls are relisted. Mode 3 stops before the
    ''' sync, and other modes sync without relisting.
    ''' </summary>
    Private Sub ActClick(ix As Integer, Mode As Integer)

        Dim ActStr As String = ""
        Dim i As Integer
        Dim Flag As Boolean = False
        Dim Matches As Integer
        Dim NameIx As Integer
        Dim X As Integer
        Dim Y As Integer

        On Error GoTo ENDIT
        ' While action 1 or 2 is selected with an AltHdTag or AltSdTag above 0, the only one of 7
        ' and 8 that can be chosen is the one equal to that tag. With ActCol(1) = 2 and AltHdTag =
        ' 8, a click on 7 returns at once with nothing changed or repainted.
        If (ix = 7 Or ix = 8) Then

            If ActCol(1) = 2 And AltHdTag > 0 Then
                If Not AltHdTag = ix Then Return
            End If
            If ActCol(2) = 2 And AltSdTag > 0 Then
                If Not AltSdTag = ix Then Return
            End If
        End If

        If CPMode Then

            ' In CP mode, CPActClick handles the click. Afterwards, action 13 also selects action
            ' 1, and any other action clears 13.
            CPActClick(ix, Mode)

            If ix = 13 Then
                ActCol(1) = 2
            Else
                ActCol(13) = 1
            End If

        Else

            ' Action 17 toggles on its own: 1 becomes 2, and any other value, 0 included, becomes
            ' 1. Any other click turns 17 off.
            If ix = 17 Then

                If ActCol(17) = 1 Then
                    ActCol(17) = 2
                Else
                    ActCol(17) = 1
                End If

            Else

                ActCol(17) = 1

                If Not SPLMode Then
                    SplitCodeStart = ""
                    SPLEnds = ""
                End If

                If ix = 0 Then ActCol(13) = 1

                Select Case ActCol(ix)

                    Case 0

                        Return

                    Case 2


                        ' When the clicked action is already selected, 14 stays selected and also
                        ' selects 0. Any other action above 0 is turned off, and if none of 1 to
                        ' 16 is left selected, 0 is selected as the fallback. A click on a
                        ' selected 0 changes nothing.
                        Select Case ix

                            Case 14

                                ActCol(0) = 2

                            Case Is > 0

                                ActCol(ix) = 1

                                For i = 1 To 16

                                    If ActCol(i) = 2 Then
                                        Flag = True
                                        Exit For
                                    End If

                                Next i

                                If Not Flag Then ActCol(0) = 2

                        End Select


                    Case 1

                        ' 1 Action

                        Select Case ix

                            Case 17

                                ActCol(17) = 2

                            Case 0, 14

                                ' Actions 0 and 14 are exclusive: every non-zero entry from 0 to
                                ' 16 is turned off before the clicked one is selected.
                                For i = 0 To 16
                                    If Not ActCol(i) = 0 Then ActCol(i) = 1
                                Next i

                                ActCol(ix) = 2

                            ' Actions 1 to 6 are exclusive among themselves. Entries 0 and 14 are
                            ' set to 1 outright, even from 0, while the loop keeps other zeros.
                            ' Choosing 5 or 6 also turns off 11 and 12.
                            Case 1 To 6

                                ' Hdr/Fac Clicked

                                ActCol(0) = 1
                                ActCol(14) = 1

                                For i = 0 To 6
                                    If Not ActCol(i) = 0 Then ActCol(i) = 1
                                Next i
                                ActCol(ix) = 2

                                If ix = 5 Or ix = 6 Then

                                    ' Capacity: Girl Out of Quota removes MGA/GFL as Outputs

                                    ActCol(11) = 1
                                    ActCol(12) = 1

                                End If

                            ' Actions 11 and 12 normally become exclusive. With 5 or 6 selected
                            ' and ActShort(5) equal to "VCT", nothing changes. Without 5 or 6,
                            ' choosing 11 or 12 also turns off 9 and 10.
                            Case 11, 12

                                ' Mbr Output can be Both MGA/GFL
                                ' or only One

                                If ActCol(5) = 2 Or ActCol(6) = 2 Then

                                    ' Is Capacity Active?

                                    If ActShort(5) = "VCT" Then

                                        ' No- Capacity other than Girl Out of Quota is phasing
                                        ' do not allow modification of Output

                                    Else

                                        ' Yes - Cap is Giving into a Facing Boy Couple
                                        ' Active Giver and Geting Recipient should be Swing

                                        ' Can't allow MGA -or- GFL Unbalanced Output

                                        ActCol(11) = 1
                                        ActCol(12) = 1
                                        ActCol(ix) = 2

                                    End If

                                Else

                                    ' Doesn't have Role Reversing Capacity 
                                    ' Girl Selected - Pop all Boys Out

                                    If ActCol(9) = 2 Or ActCol(10) = 2 Then
                                        If Not ActCol(9) = 0 Then ActCol(9) = 1
                                        If Not ActCol(10) = 0 Then ActCol(10) = 1
                                    End If
                                    ActCol(11) = 1
                                    ActCol(12) = 1
                                    ActCol(ix) = 2
                                End If

                            ' This range also covers 11 to 13. Choosing 7 to 10, 15 or 16
                            ' therefore turns off 11, 12 and 13 along with 0 and 14, leaving only
                            ' the clicked action selected within 7 to 16.
                            Case 7 To 10, 15, 16

                                ' Girl Selected- Pop Hdr Out

                                ActCol(0) = 1
                                ActCol(14) = 1

                                For i = 7 To 16
                                    If Not ActCol(i) = 0 Then ActCol(i) = 1
                                Next i

                                ActCol(ix) = 2

                            Case 13

                                ' Forced Lines

                                ActCol(13) = 2

                                ' Action 13 is selected and then checked against the ActTag length
                                ' of each selected action in 1 to 10. A one-character tag turns 13
                                ' off. A three-character tag keeps it only if the first two
                                ' characters of NameLab(5) and NameLab(6), counting only entries
                                ' above 0, match exactly two of the tag's characters. Other
                                ' lengths leave it alone. NameLab(5) = 12, NameLab(6) = 0 and tag
                                ' "123" give 2 matches.
                                For i = 1 To 10

                                    If ActCol(i) = 2 Then

                                        Select Case Len(ActTag(i)) - 1

                                            Case 0

                                                ' Forced Spot Action

                                                ActCol(13) = 1

                                            Case 2

                                                ' Forced Line Action
                                                ' Count no of Boy Matches in Next with Parent

                                                Matches = 0

                                                For NameIx = 5 To 6

                                                    If NameLab(NameIx) > 0 Then

                                                        ' Check Boy

                                                        For X = 1 To 2

                                                            ' Check CatLeg

                                                            For Y = 1 To 3

                                                                If Mid(NameLab(NameIx), X, 1) = Mid(ActTag(i), Y, 1) Then
                                                                    Matches = Matches + 1
                                                                End If

                                                            Next Y

                                                        Next X

                                                    End If

                                                Next NameIx

                                                If Not Matches = 2 Then ActCol(13) = 1

                                        End Select

                                    End If

                                Next i

                                ' If 13 survives, a selected 14 is replaced by 0, and 9 and 10 are
                                ' turned off unless they are 0.
                                If ActCol(13) = 2 Then

                                    If ActCol(14) = 2 Then

                                        ' Up Facing Boy Girl Selected From Lines

                                        ActCol(0) = 2
                                    End If
                                    ActCol(14) = 1

                                    ' Pop Girl Out

                                    If Not ActCol(9) = 0 Then ActCol(9) = 1
                                    If Not ActCol(10) = 0 Then ActCol(10) = 1

                                End If

                        End Select

                End Select

            End If

        End If

        ' Mode 3 leaves the labels unsynced and nothing relisted.
        If Mode = 3 Then Return

        SyncALabs()

        If Mode = 1 Then

            ' With asymmetry on, ActCode is taken from the form that ZMode selects. The ZRot and
            ' MRot cases also copy that form into SquForm, so later work on SquForm uses it.
            ' CheckOuts runs only in the other branch.
            If AsymIsOn() Then

                ' Force action based on current Asym Mode

                Select Case ZMode

                    Case CallMode.Main

                        ActCode = GetActCode(SquForm)

                    Case CallMode.ZRot

                        ActCode = GetActCode(ZForm)
                        SquForm = ZForm

                    Case CallMode.MRot

                        ActCode = GetActCode(MForm)
                        SquForm = MForm

                    Case CallMode.CSpl

                        ActCode = GetActCode(SquForm)

                End Select

                ListCalls(0)
                SetActMark(0)

            Else

                ' Displayed Call List Shows Actions available to Caller

                ActCode = GetActCode(SquForm)
                ListCalls(0)
                CheckOuts(SquForm)
                SetActMark(0)
            End If

            ' In CP mode, actions 1 and 3 also highlight AppLabelOne.
            If CPMode Then
                Select Case ix
                    Case 1, 3
                        AppLabelOne.Background = GetColor(2)
                End Select
            End If

        End If

        Return

' Any failing statement resumes at the next one, so the rest of the update still runs.
ENDIT:

        Resume Next

    End Sub


End Class
