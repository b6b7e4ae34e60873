' Lets the user browse routines stored in the PlayMods table as three linked lists (collections,
' their variants, and each variant's routines) and load the chosen routine into the main window.
' Picking a collection fills the variant list, picking a variant fills the routine list, and
' picking a routine loads it through ModShow; IsBlocked mutes the selection handlers while a list
' is being refilled. A demo mode walks through the routines in order, using the DemOK code that
' ModShow leaves behind to skip routines that cannot be loaded. A second mode plays single moves
' from the Moves table, one step per call. Shared values such as AutoMode, Msg, MsgCode,
' Connection and MoveTimer are read and written here, and every routine swallows errors with On
' Error Resume Next.
Imports System.ComponentModel
Imports System.Data
Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class PlayerWindow

    ''' <summary>
    ''' Taken from Application.Current.MainWindow when the window is constructed, so the main window
    ''' must already exist and be a MainWindow by then.
    ''' </summary>
    Dim Main As MainWindow = Application.Current.MainWindow
    ''' <summary>
    ''' Base height before Scale is applied; SizeChanged also uses it as the height at which the
    ''' font size is 11.
    ''' </summary>
    Dim WinHeight As Integer = 480
    ''' <summary>
    ''' Width-to-height ratio fixed by LoadPlayer, e.g. 320 / 480 ≈ 0.667 at any Scale, and kept on
    ''' every resize.
    ''' </summary>
    Dim WinRatio As Double
    ''' <summary>
    ''' True while CShow, VShow or MShow clears and refills a list, so the selection handlers ignore
    ''' the changes this causes.
    ''' </summary>
    Dim IsBlocked As Boolean
    Dim PBlock As Boolean
    Dim DBlock As Boolean
    Dim Scaling As Boolean = True
    ''' <summary>
    ''' Result left by ModShow: 0 when the routine loaded, 1 when the reset was refused or the
    ''' layout lacks a feature, 2 when the routine's square/rectangle kind does not match HexMode;
    ''' PlayNext moves on whenever it is above 0.
    ''' </summary>
    Dim DemOK As Integer
    Dim ModText() As String
    Dim DemID As Integer

    Private Sub Player_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        On Error Resume Next
    End Sub

    Sub LoadPlayer()
        On Error Resume Next
        ' PlayerLoaded makes this setup run only once, which also stops the Tick handler from
        ' being attached twice.
        If PlayerLoaded Then Exit Sub
        Me.Height = Scale * WinHeight
        Me.Width = Scale * 320
        WinRatio = (Me.Width) / (Me.Height)
        Left = Main.Left + Main.GrdRoutList.ActualWidth + Main.GrdFloor.ActualWidth + 20
        Top = Main.Top + 60
        AddHandler MoveTimer.Tick, AddressOf MoveTimer_Tick
        ' A one-second interval, but the timer is left stopped; MoveTimer_Tick stops it again on
        ' each tick, so each tick has to be started from outside.
        MoveTimer.Interval = New TimeSpan(0, 0, 0, 0, 1000)
        MoveTimer.Stop()
        ' CShow selects the first collection, but PlayerLoaded is still False here, so
        ' CList_SelectionChanged returns early and the variant and routine lists stay empty until
        ' the user picks a collection.
        CShow(0)
        Player.Visibility = Windows.Visibility.Visible
        CList.SelectedIndex = -1
        VList.SelectedIndex = -1
        MList.SelectedIndex = -1
        PlayerLoaded = True
    End Sub

    Private Sub Player_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        On Error Resume Next
        ClosePlayer()
        ' Unless the application is shutting down, the close is cancelled and ClosePlayer only
        ' hides the window, so the same instance and its lists are reused.
        If Not ShutDown Then e.Cancel = True
    End Sub

    Private Sub Player_SizeChanged(ByVal sender As Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        On Error Resume Next
        ' Height follows Width to keep WinRatio. Font size scales from 11 at WinHeight, e.g. a
        ' height of 720 gives 11 × 720 / 480 = 16.5. Setting Height raises SizeChanged again, but
        ' the second pass computes the same values.
        Me.Height = (Me.Width) / (WinRatio)
        Me.FontSize = (11 * Me.Height) / WinHeight
    End Sub

    Private Sub BtDemo_Click(sender As Object, e As RoutedEventArgs) Handles BtDemo.Click
        On Error Resume Next
        ' With ChkMoves ticked the button toggles AutoMode between 0 and 10 and steps through
        ' moves. Otherwise it starts the routine demo from AutoMode 0 or stops a running demo
        ' (AutoMode 9); other AutoMode values do nothing.
        If ChkMoves.IsChecked Then
            Select Case AutoMode
                Case 0
                    AutoMode = 10
                    BtDemo.Background = Main.ColGreen.Background
                    PlayNextMove()
                Case Else
                    AutoMode = 0
                    MoveTimer.Stop()
                    BtDemo.Background = Brushes.LightGray
            End Select
        Else
            Select Case AutoMode
                Case 0
                    If Not Main.ReadyToQuit() Then Exit Sub
                    Msg = "Going to reset Square and start playing routines from Choreo Collection in Demo Mode."
                    Msg += vbCrLf + vbCrLf + "Continue?"
                    Main.CallMessage(2, 12, 4, "Demo", "")
                    ' A dialog answer of 3 cancels the demo before any routine is touched.
                    If MsgCode = 3 Then Exit Sub
                    PlayNext()
                Case 9
                    AutoMode = 0
                    Main.RoutStop()
                    BtDemo.Background = Brushes.LightGray
                    ' On stop, TestMsg is copied to the clipboard before the beep.
                    Clipboard.SetText(TestMsg)
                    Main.VBeep(4)
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Advances the demo to the next routine that loads: the next entry in MList, or else the next
    ''' variant, whose handler refills MList and loads its first routine, or else the next
    ''' collection, which cascades through VShow and MShow the same way. Setting each SelectedIndex
    ''' runs the handlers synchronously, so DemOK is already set when it is tested.
    ''' </summary>
    Sub PlayNext()
        On Error Resume Next
        Sleep(2000)
        Dim SelMCode As Integer = MList.SelectedIndex
        ' The demo needs a routine already selected as its starting point; with none, it switches
        ' itself off.
        If MList.Items.Count = 0 Or SelMCode = -1 Then
            AutoMode = 0
            BtDemo.Background = Brushes.LightGray
            Exit Sub
        End If
        Do
            SelMCode = MList.SelectedIndex
            If SelMCode < (MList.Items.Count - 1) Then
                DemOK = 0
                ' AutoMode is set to 9 before each selection change so that ModShow's GetOut
                ' branch skips its message box during the demo.
                AutoMode = 9
                MList.SelectedIndex = SelMCode + 1
                Dim MCode As Integer = CType(MList.Items(MList.SelectedIndex), ListItem).ListItemID
                If DemOK > 0 Then Continue Do
                Exit Do
            End If
            SelMCode = VList.SelectedIndex
            If SelMCode < (VList.Items.Count - 1) Then
                DemOK = 0
                AutoMode = 9
                VList.SelectedIndex = SelMCode + 1
                If DemOK > 0 Then Continue Do
                Exit Do
            End If
            SelMCode = CList.SelectedIndex
            DemOK = 0
            AutoMode = 9
            ' In HexMode -1 the collection index advances and wraps, e.g. 4 → 5 and 5 or more → 0,
            ' so indexes 0 to 5 are cycled. In any other mode only indexes 5 and 6 swap; at any
            ' other index the selection does not change, DemOK stays 0 and the loop ends.
            Select Case HexMode
                Case -1
                    Select Case SelMCode
                        Case Is < 4
                            CList.SelectedIndex = SelMCode + 1
                        Case Else
                            CList.SelectedIndex = 0
                    End Select
                Case Else
                    Select Case SelMCode
                        Case 5
                            CList.SelectedIndex = 6
                        Case 6
                            CList.SelectedIndex = 5
                    End Select
            End Select
            If DemOK > 0 Then Continue Do
            Exit Do
        Loop
        ' Once a loadable routine is selected, it is started after a two-second pause and its name
        ' is copied to the main window.
        AutoMode = 9
        BtDemo.Background = Main.ColGreen.Background
        MList.ScrollIntoView(MList.Items(MList.SelectedIndex))
        Sleep(2000)
        Main.RoutRun()
        Main.BoxRoutine.Text = CType(MList.Items(MList.SelectedIndex), ListItem).ListItemNme
    End Sub

    ''' <summary>
    ''' Each call plays one action. The static values keep the position between calls: MvID is the
    ''' starting ID asked for once, MCod is the row index in the query result, and CycNum counts the
    ''' X markers of that row already played. A row is left when it has no X marker left to play.
    ''' </summary>
    Sub PlayNextMove()
        Static MvID As Integer
        Static CycNum As Integer
        Static MCod As Integer = -1
        Dim XNum As Integer = -1
        Dim CCod As Integer
        Dim MovStr As String = ""
        Dim ActStr As String = ""
        Dim MDS As New DataSet
        Dim FormID As Integer
        Dim ActNum As Integer
        Dim Sel As String = ""
        On Error Resume Next
        Do
            If MvID = 0 Then
                Msg = "Enter MvID to start with:"
                Main.CallMessage(1, 35, 6, "TestMoves", "")
                ' A dialog result of 1 abandons the prompt; otherwise the typed text in Msg
                ' becomes the starting MvID.
                If MsgCode = 1 Then Exit Sub
                MvID = CType(Msg, Integer)
            End If
            ' CycNum 0 means a fresh row is due, so MCod advances; on the first call it goes from
            ' -1 to 0.
            If CycNum = 0 Then MCod += 1
            ' Rows are fetched from MvID upward in ascending order, so MCod counts rows from the
            ' starting move.
            Sel = "SELECT CallID, FormID, Move FROM Moves WHERE MvID >= " & MvID & " ORDER BY MvID ASC;"
            Dim MDA As New OleDbDataAdapter(Sel, Connection)
            MDA.Fill(MDS, "Moves")
            MovStr = MDS.Tables("Moves").Rows(MCod).Item(2).ToString
            CCod = CType(MDS.Tables("Moves").Rows(MCod).Item(0), Integer)
            FormID = CType(MDS.Tables("Moves").Rows(MCod).Item(1), Integer)
            ' The displayed code and the stack entry pack both numbers, e.g. CallID 12 and FormID
            ' 7 give 12007.
            ChkMoves.Content = CStr(CCod * 1000 + FormID)
            ' XNum counts the X markers found from the fourth character on, and only the one whose
            ' ordinal equals CycNum is used. With CycNum 1 the first X is skipped and the second
            ' is played.
            For ix As Integer = 4 To Len(MovStr)
                If Mid(MovStr, ix, 1) <> "X" Then Continue For
                XNum += 1
                If XNum <> CycNum Then Continue For
                CycNum += 1
                ActStr = Mid(MovStr, ix + 1, 4)
                ' The action number is the first digit of the four characters after the X, minus
                ' one, and is raised to 1 when it comes out as 0; e.g. digit 3 gives 2, and digits
                ' 1 and 2 both give 1.
                ActNum = CType(Mid(ActStr, 1, 1), Integer) - 1
                If ActNum = 0 Then ActNum = 1
                ' Immune is True only for the SelectForm call.
                Immune = True
                Main.SelectForm(FormID)
                Immune = False
                SquForm = FormID
                Main.ReviseArr(FormID, True)
                Main.FasrClick("R", ActNum, True)
                Main.FasrClick("S", 1, True)
                Main.FasrClick("S", 3, True)
                Main.FasrClick("B", 1, True)
                Main.FasrClick("G", 1, True)
                Main.FasrClick("F", 0, True)
                Main.SetActsFromCode(ActStr)
                ActCode = ActStr
                Main.ShowState(0, 0)
                Main.AddToStack((CCod * 1000 + FormID), "")
                Exit Sub
            Next
            ' When the last fetched row has no X left, the move demo ends and AutoMode returns to
            ' 0.
            If MCod = MDS.Tables("Moves").Rows.Count - 1 Then
                Msg = "Done with all moves."
                Main.CallMessage(1, 2, 2, "PlayNextMove", "")
                AutoMode = 0
                Main.RoutStop()
                BtDemo.Background = Brushes.LightGray
                Exit Sub
            End If
            ' Resets the counters so the next pass of the loop advances MCod and scans the new row
            ' from its first X.
            CycNum = 0
            XNum = -1
        Loop
    End Sub

    Sub MoveTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs)
        On Error Resume Next
        MoveTimer.Stop()
        ' While GrdRoll is shown the tick goes to RollSet, and only when TestOn is set; otherwise
        ' it plays the next move.
        Select Case Main.GrdRoll.Visibility
            Case Windows.Visibility.Visible
                If TestOn Then Main.RollSet()
            Case Else
                PlayNextMove()
        End Select
    End Sub

    ''' <summary>
    ''' Reads the header rows (MNum 0) and one row per collection (VNum 0, CNum below 99). Each
    ''' collection's text is column 6 of its header row with VNum 1. The entry whose column 1 equals
    ''' CNum is selected, otherwise the first.
    ''' </summary>
    Sub CShow(ByVal CNum As Integer)
        On Error Resume Next
        Dim SelCode As Integer
        Dim Sel As String = ""
        Dim CText As String = ""
        Dim MDAT As OleDbDataAdapter
        Dim MDAM As OleDbDataAdapter
        Dim MDST As New DataSet
        Dim MDSM As New DataSet
        Dim MRows() As DataRow
        IsBlocked = True
        CList.Items.Clear()
        Sel = "SELECT * FROM PlayMods WHERE MNum = 0;"
        MDAT = New OleDbDataAdapter(Sel, Connection)
        MDAT.Fill(MDST, "Text")
        Sel = "SELECT * FROM PlayMods WHERE CNum < 99 AND VNum = 0 ORDER BY ModID;"
        MDAM = New OleDbDataAdapter(Sel, Connection)
        MDAM.Fill(MDSM, "Mods")
        For ix As Integer = 0 To MDSM.Tables("Mods").Rows.Count - 1
            Dim MCode As Integer = CType(MDSM.Tables("Mods").Rows(ix).Item(1), Integer)
            MRows = MDST.Tables("Text").Select("CNum = " & MCode & " AND VNum = 1")
            CText = MRows(0).Item(6).ToString
            CList.Items.Add(New ListItem(CType(MDSM.Tables("Mods").Rows(ix).Item(1), Integer), CText, MDSM.Tables("Mods").Rows(ix).Item(4).ToString))
            If CType(MDSM.Tables("Mods").Rows(ix).Item(1), Integer) = CNum Then SelCode = ix
        Next
        ' IsBlocked is cleared before the selection is set so that the change reaches
        ' CList_SelectionChanged.
        IsBlocked = False
        CList.SelectedIndex = SelCode
    End Sub

    Private Sub CList_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles CList.SelectionChanged
        On Error Resume Next
        If IsBlocked Or Not PlayerLoaded Then Exit Sub
        BoxText.Text = ""
        GrdText.Visibility = Windows.Visibility.Hidden
        Dim CNum As Integer = CType(CList.Items(CList.SelectedIndex), ListItem).ListItemID
        Msg = ""
        ' Collection numbers up to 30 belong to one shape and 31 or more to the other. A mismatch
        ' with HexMode only raises a warning; the variant list is still filled.
        Select Case HexMode
            Case -1
                If CNum > 30 Then Msg = "This collection is for Rectangle. You must switch to " & _
                    "Square Mode in order to load samples into the main window."
            Case Else
                If CNum < 31 Then Msg = "This collection is for Square. You must switch to " & _
                    "Rectangle Mode in order to load samples into the main window."
        End Select
        If Msg <> "" Then Main.CallMessage(1, 2, 2, "Show in Main", "")
        CList.Tag = CStr(CNum)
        VShow(CNum, 0)
        CBox.Text = CType(CList.Items(CList.SelectedIndex), ListItem).ListItemTag.ToString
    End Sub

    Private Sub VShow(ByVal CNum As Integer, ByVal VNum As Integer)
        On Error Resume Next
        Dim SelCode As Integer
        Dim Sel As String = ""
        Dim MDAM As OleDbDataAdapter
        Dim MDSM As New DataSet
        IsBlocked = True
        VList.Items.Clear()
        ' Variant header rows for the collection are those with VNum above 0 and MNum 0.
        Sel = "SELECT * FROM PlayMods WHERE CNum = " & CNum & " AND VNum > 0 AND MNum = 0 ORDER BY ModID;"
        MDAM = New OleDbDataAdapter(Sel, Connection)
        MDAM.Fill(MDSM, "Mods")
        For ix As Integer = 0 To MDSM.Tables("Mods").Rows.Count - 1
            ' Packs collection and variant into one ID, e.g. CNum 3 and VNum 2 give 302000. MShow
            ' then takes the routines from the ModID range 302001 to 302999.
            Dim VID As Integer = CNum * 100000 + CType(MDSM.Tables("Mods").Rows(ix).Item(2), Integer) * 1000
            VList.Items.Add(New ListItem(VID, "", MDSM.Tables("Mods").Rows(ix).Item(4).ToString))
            If CType(MDSM.Tables("Mods").Rows(ix).Item(2), Integer) = VNum Then SelCode = ix
        Next
        IsBlocked = False
        ' VNum 0 matches no row, because the query only returns VNum above 0, so SelCode stays 0
        ' and the first variant is selected.
        VList.SelectedIndex = SelCode
    End Sub

    Private Sub VList_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles VList.SelectionChanged
        On Error Resume Next
        If IsBlocked Then Exit Sub
        Dim VID As Integer = CType(VList.Items(VList.SelectedIndex), ListItem).ListItemID
        VList.Tag = CStr(VID)
        MShow(VID, 0)
    End Sub

    Private Sub MShow(ByVal VID As Integer, ByVal SelID As Integer)
        On Error Resume Next
        Dim SelCode As Integer
        Dim Sel As String = ""
        Dim RoutName As String = ""
        Dim RoutText As String = ""
        Dim MDAM As OleDbDataAdapter
        Dim MDSM As New DataSet
        IsBlocked = True
        MList.Items.Clear()
        ' Both bounds are exclusive, which leaves out the row whose ModID equals the VID itself.
        Sel = "SELECT * FROM PlayMods WHERE ModID > " & VID & " AND ModID < " & VID + 1000 & " ORDER BY ModID;"
        MDAM = New OleDbDataAdapter(Sel, Connection)
        MDAM.Fill(MDSM, "Mods")
        For ix As Integer = 0 To MDSM.Tables("Mods").Rows.Count - 1
            Dim Code As Integer = CType(MDSM.Tables("Mods").Rows(ix).Item(0), Integer)
            RoutName = MDSM.Tables("Mods").Rows(ix).Item(4).ToString
            RoutText = MDSM.Tables("Mods").Rows(ix).Item(7).ToString
            MList.Items.Add(New ListItem(Code, RoutText, RoutName))
            If Code = SelID Then SelCode = ix
        Next
        IsBlocked = False
        ' Items.Clear has reset the index to -1, so setting it here raises MList_SelectionChanged
        ' and loads the routine.
        MList.SelectedIndex = SelCode
    End Sub

    Private Sub MList_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles MList.SelectionChanged
        On Error Resume Next
        If IsBlocked Then Exit Sub
        BoxText.Text = ""
        GrdText.Visibility = Windows.Visibility.Hidden
        ' Clearing the list also raises this handler with index -1; the text box is hidden before
        ' that early exit.
        If MList.SelectedIndex = -1 Then Exit Sub
        Dim ModID As Integer = CType(MList.Items(MList.SelectedIndex), ListItem).ListItemID
        ModShow(ModID)
        MList.Tag = CStr(ModID)
    End Sub

    Private Function MClear() As Boolean
        On Error Resume Next
        ' If the main window declines to drop its current routine, nothing is reset and False
        ' tells ModShow to give up.
        If Not Main.ReadyToQuit() Then Return False
        Main.RoutReset()
        BoxText.Text = ""
        GrdText.Visibility = Windows.Visibility.Hidden
        Return True
    End Function

    Sub ModShow(ByVal ModID As Integer)
        On Error Resume Next
        Dim ModName As String = ""
        Dim ModStr As String = ""
        Dim IsHexRoutine As Boolean = False
        Dim Sel As String = ""
        Dim MDAM As OleDbDataAdapter
        Dim MDSM As New DataSet
        ' A refused reset records DemOK 1 so that the demo moves past this routine.
        If Not MClear() Then
            DemOK = 1
            Exit Sub
        End If
        ' A nonzero ModID loads column 5 from the database. A zero ModID uses Msg when it looks
        ' like a routine string ("M" first and "." fifth); any other Msg leaves without loading.
        If ModID Then
            Sel = "SELECT * FROM PlayMods WHERE ModID = " & ModID & ";"
            MDAM = New OleDbDataAdapter(Sel, Connection)
            MDAM.Fill(MDSM, "Mods")
            ModName = MDSM.Tables("Mods").Rows(0).Item(4).ToString
            If MDSM.Tables("Mods").Rows(0).Item(7).ToString <> "" Then
                BtText.Visibility = Windows.Visibility.Visible
            Else
                BtText.Visibility = Windows.Visibility.Hidden
            End If
            ModStr = MDSM.Tables("Mods").Rows(0).Item(5).ToString
        ElseIf Mid(Msg, 1, 1) = "M" And Mid(Msg, 5, 1) = "." Then
            ModStr = Msg
        Else
            Exit Sub
        End If
        ' An "M" with "H" four characters later marks the routine as hex. In layouts 0 and 3, or
        ' in other layouts when Chat is above 0, a "Z" or any "M" not followed by "." four
        ' characters later is unsupported. In those cases a hex marker is therefore rejected too.
        For ix As Integer = 1 To Len(ModStr)
            If Mid(ModStr, ix, 1) = "M" And Mid(ModStr, ix + 4, 1) = "H" Then IsHexRoutine = True
            Select Case LayoutMode
                Case 0, 3
                    If Mid(ModStr, ix, 1) = "Z" Then GoTo GetOut
                    If Mid(ModStr, ix, 1) = "M" And Mid(ModStr, ix + 4, 1) <> "." Then GoTo GetOut
                Case Else
                    If Chat > 0 Then
                        If Mid(ModStr, ix, 1) = "Z" Then GoTo GetOut
                        If Mid(ModStr, ix, 1) = "M" And Mid(ModStr, ix + 4, 1) <> "." Then GoTo GetOut
                    End If
            End Select
        Next
        ' HexMode -1 accepts only routines without a hex marker, and every other mode only
        ' routines with one; a mismatch sets DemOK 2 without any message.
        Select Case HexMode
            Case -1
                If IsHexRoutine Then
                    DemOK = 2
                    Exit Sub
                End If
            Case Else
                If Not IsHexRoutine Then
                    DemOK = 2
                    Exit Sub
                End If
        End Select
        If HexMode = -1 Then Hex = False Else Hex = True
        Main.LoadChoreo(ModID)
        Main.LbBeats.Tag = ""
        Main.BoxRoutine.Text = ModName
        Main.BtRoutOpen.Tag = ""
        PlayMod = True
        DemOK = 0
        Exit Sub
GetOut:
        ' The message is skipped while the demo runs (AutoMode 9), so an unsupported routine is
        ' passed over without a prompt.
        If AutoMode <> 9 Then
            Msg = "Cannot load routine because a feature is not supported in the selected Dorbevio Layout."
            Main.CallMessage(1, 2, 2, "Player Load Routine", "")
        End If
        DemOK = 1
    End Sub

    Private Sub ImgClicked(sender As Object, e As RoutedEventArgs)
        ' The control name without its first two characters selects the action, e.g. a button
        ' named BtNext gives "Next".
        PlayerCtrls(Mid(CType(sender, Image).Name, 3))
    End Sub

    Private Sub BtClicked(sender As Object, e As RoutedEventArgs)
        PlayerCtrls(Mid(CType(sender, Button).Name, 3))
    End Sub

    Private Sub PlayerCtrls(ByVal nme As String)
        On Error Resume Next
        Dim ModID As Integer
        Dim SelMCode As Integer = MList.SelectedIndex
        Select Case nme
            Case "Close"
                ClosePlayer()
            Case "TextClose"
                GrdText.Visibility = Windows.Visibility.Hidden
                BoxText.Text = ""
            Case "Open"
                If SelMCode <= -1 Then Exit Sub
                ModID = CType(MList.Items(MList.SelectedIndex), ListItem).ListItemID
                ModShow(ModID)
                MList.Tag = CStr(ModID)
            Case "Next"
                If SelMCode >= (MList.Items.Count - 1) Then Exit Sub
                MList.SelectedIndex = SelMCode + 1
                MList.ScrollIntoView(MList.Items(MList.SelectedIndex))
            Case "Prev"
                If SelMCode <= 0 Then Exit Sub
                MList.SelectedIndex = SelMCode - 1
                MList.ScrollIntoView(MList.Items(MList.SelectedIndex))
            Case "Select"
                ' Clearing the index and restoring it raises SelectionChanged twice; the second
                ' change reloads the same routine.
                If SelMCode = -1 Then Exit Sub
                MList.SelectedIndex = -1
                MList.SelectedIndex = SelMCode
                MList.ScrollIntoView(MList.Items(MList.SelectedIndex))
            Case "Text"
                If SelMCode <= -1 Then Exit Sub
                BoxText.Text = CType(MList.Items(MList.SelectedIndex), ListItem).ListItemTag
                GrdText.Visibility = Windows.Visibility.Visible
        End Select
    End Sub

    Sub ClosePlayer()
        On Error Resume Next
        ' Stops playback and any demo, then hides the window so that Player_Closing can keep the
        ' instance alive.
        MStop = True
        PlayMod = False
        AutoMode = 0
        Hide()
    End Sub

End Class
