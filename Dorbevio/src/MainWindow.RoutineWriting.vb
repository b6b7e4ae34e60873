' Keeps the routine list LstRoutine in step with moves as they are made. WriteRoutine builds a
' display name and a tag for a move from the current mode state, picks an insertion index through
' GetWriteSpot, inserts a ListItem, refreshes the beat count through GetRoutineBeats and marks the
' routine changed with SaveFlag. RevRout steps the display back by re-initialising and re-running
' the routine up to an earlier item, then copies frame 0 of each dancer into VLeft, VTop and VTag.
' SaveFlag, ReadyToQuit and RoutSave share the save button's colour and Tag as the unsaved-changes
' marker, and BlockedInMode gates mode changes while reviewing. IsLoad is held True while
' WriteRoutine edits the list and is restored before it returns.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Threading
Imports System.Net.Sockets
Imports System.IO.Ports
Imports System.Windows.Ink
Imports System.Speech.Synthesis

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' When True, RevRout reruns up to the selected item itself rather than the one above it.
    ''' </summary>
    Private RevSilent As Boolean
    ''' <summary>
    ''' Index where WriteRoutine last inserted; set to MaxItems - 1 when the list overflows and its
    ''' top item is dropped.
    ''' </summary>
    Private FlowInd As Integer
    ''' <summary>
    ''' True only while RevRout is re-running the routine.
    ''' </summary>
    Private WMoved As Boolean

    Friend WithEvents LstTest As System.Windows.Controls.ListBox

    Public Sub WriteRoutine(ByVal MvID As Integer, ByVal Code As String)
        'subroutine called when routine has been updated

        Dim ctrl, UseAsymTag As Boolean
        Dim ExCrt, WriteInd, num, MaxItems, MShInd As Integer
        Dim PrevAct As String
        Dim MvTag As String = ""
        Dim MvName As String = ""
        ' Any runtime error jumps to Err_, which resumes at the statement after the failing one,
        ' so a failed step is skipped rather than ending the write.
        On Error GoTo Err_

        'Gets move name according to current zmode (expanded name with z letter)

        If MvID = 998 Or MvID = 999 Then
            MvTag = MvID & Code
            MvName = CrtName
        Else
            ' In CrtMode 13, IDs below 1000 take their tag from SetRoutine(MvID, 3) and skip all
            ' z-mode naming; names starting "XXX" lose those three letters and get a "[TO]"
            ' prefix, others get "MN ".
            If CrtMode = 13 Then
                If MvID < 1000 Then
                    ctrl = Mid(CrtName, 1, 3) = "XXX"
                    If ctrl Then
                        MvName = "  [TO] " & Mid(CrtName, 4)
                    Else
                        MvName = "MN " & CrtName
                    End If
                    MvTag = SetRoutine(MvID, 3)
                    GoTo FixList
                End If
            End If
            ' With ZMode CSpl and a non-zero CMCall, the name pairs the ShortName of call CMCall \
            ' 1000 with CrtName.
            ctrl = (ZMode = CallMode.CSpl And CMCall > 0)
            If ctrl Then
                ' Int floors the division and Format pads to three digits, so MvID 12345 gives
                ' "012" followed by Code.
                MvTag = Format(CInt(Int(MvID / 1000)), "000") & Code
                ExCrt = Int(CMCall / 1000)
                MvName = CallArray(ExCrt).ShortName & " / " & CrtName
            Else
                ExCrt = Int(MvID / 1000)
                ' YBlock, or a "#" at the start of the call's ShortName, makes the ZMode 0 tag come
                ' from SetRoutine(MvID, 1).
                ctrl = YBlock Or Mid(CallArray(ExCrt).ShortName, 1, 1) = "#"
                If ctrl Then
                    UseAsymTag = True
                End If
                ' Clearing LastActName in z modes 1 to 4 forces the action name to be written in
                ' front of this move.
                If ZMode > 0 And ZMode < 5 Then
                    LastActName = ""
                End If
                If FromYList Then
                    LastActName = ""
                    ' The Y-list name comes from the label whose name ends with the fourth
                    ' character of SymCode.
                    Dim y = CType(GrdMain.FindName("YActLab" & Mid(SymCode, 4, 1)), Label)
                    MvName = y.Content.ToString & " " & CrtName
                Else
                    Select Case CPMode
                        Case 0
                            CrtActName = GetCrtActName()
                        Case True
                            CrtActName = CPGetActName(Mid(ActCode, 2, 3))
                    End Select
                    ' The action name is written only when it differs from the previous one; a
                    ' repeated action is replaced by three spaces.
                    ctrl = CrtActName <> LastActName
                    If ctrl Then
                        PrevAct = CrtActName & " " & CrtName
                        LastActName = CrtActName
                    Else
                        PrevAct = Space(3) & CrtName
                    End If
                    MvName = PrevAct
                End If
                Select Case ZMode
                    Case 0
                        Select Case UseAsymTag 'Creates MvTag according to z mode (BA Z=0)
                            Case False
                                If SPLMode Then
                                    MvTag = SPLSetRoutine(ExCrt)
                                Else
                                    MvTag = SetRoutine(MvID, 0)
                                End If
                            Case True
                                MvTag = SetRoutine(MvID, 1)
                        End Select
                    ' These modes build the tag like CSpl: the three-digit call number followed by
                    ' Code.
                    Case 1 To 4
                        MvTag = Format(Int(MvID / 1000), "000") & Code
                        ' A leading "ALL" is cut off and LastActName cleared, so the next move
                        ' writes its action name again.
                        If Mid(MvName, 1, 3) = "ALL" Then
                            LastActName = ""
                            MvName = Mid(MvName, 4)
                        End If
                        MShInd = 0
                        ' MShInd sums the first digit of each of the eight shell slots above zero;
                        ' a total of exactly 4 adds "BS." and exactly 8 adds "GS.", so four slots
                        ' starting with 1 give "BS.", and any other total adds nothing.
                        Select Case ZMode 'Sets up Mvshell for A or B (mass indicator)
                            Case CallMode.ZRot
                                For num = 1 To 8
                                    If ZShell(num) > 0 Then
                                        MShInd = MShInd + Val(Mid(ZShell(num), 1, 1))
                                    End If
                                Next
                            Case CallMode.MRot
                                For num = 1 To 8
                                    If MShell(num) > 0 Then
                                        MShInd = MShInd + Val(Mid(MShell(num), 1, 1))
                                    End If
                                Next
                        End Select
                        Select Case MShInd 'sets up the mass if there is one for either A or B
                            Case 4
                                MvName = "BS." & Trim(MvName)
                            Case 8
                                MvName = "GS." & Trim(MvName)
                        End Select
                End Select
            End If
        End If

FixList:   '-------------------------------------Return Calls

        Dim blst As Boolean = IsLoad
        IsLoad = True
        'Find the suitable write location (either just after selected item, or at end of list,
        'deleting intervening items when in appendix save mode
        If MAppIns > 0 Then
            WriteInd = LstRoutine.Items.Count
        Else
            WriteInd = GetWriteSpot()
        End If
        ' An index below 2, including -1 from a list of one item or none, writes nothing.
        If WriteInd < 2 Then
            IsLoad = blst
            Exit Sub
        End If
        FlowInd = WriteInd

        If MvName = "[X]" Then 'does not write incomplete routine to consecutive spots
            If CType(LstRoutine.Items(WriteInd - 1), ListItem).ListItemNme = MvName Then
                IsLoad = blst
                Exit Sub
            End If
        Else   'Adds [A] [B] [M] before move name according to zmode
            Select Case ZMode
                Case CallMode.ZRot
                    MvName = "[" & ZPlane & "A] " & MvName
                Case CallMode.MRot
                    MvName = "[" & ZPlane & "B] " & MvName
                Case CallMode.CSpl
                    MvName = "[" & ZPlane & "M] " & MvName
            End Select
        End If

        If CPMode Then
            ' Mid from position 7 removes the first six characters, the "ALL 4" and the character
            ' after it.
            If Mid(MvName, 1, 5) = "ALL 4" Then
                MvName = Mid(MvName, 7)
            End If
        End If

        ' The new item's ID is CrtBeats, which GetRoutineBeats adds into the routine total.
        LstRoutine.Items.Insert(WriteInd, New ListItem(CrtBeats, "", MvName))

        LbBeats.Content = GetRoutineBeats(LstRoutine.Items.Count - 1)
        ' A restore tag of "9" empties BackList(0) on the next write and is set to "-1" so this
        ' happens once.
        If BtRoutRestore.Tag.ToString = "9" Then
            BackList(0).Clear()
            BtRoutRestore.Tag = "-1"
        End If

        LstRoutine.ScrollIntoView(LstRoutine.Items(WriteInd))
        ' The tag is stored on the item just above the inserted one (WriteInd - 1), not on the new
        ' item.
        CType(LstRoutine.Items(WriteInd - 1), ListItem).ListItemTag = MvTag
        LbRoutMsg.Visibility = Visibility.Hidden
        ' Without a licence and outside chat the list is cut from the top down to 10 items and
        ' LbRoutMsg is shown.
        If Licensed = 0 And Chat = 0 Then
            If LstRoutine.Items.Count > 10 Then
                While LstRoutine.Items.Count > 10
                    LstRoutine.Items.RemoveAt(0)
                End While
                LbRoutMsg.Visibility = Visibility.Visible
            End If
        End If
        If Chat = 0 Then
            MaxItems = 196
        Else
            MaxItems = 50
        End If
        ' Only the single top item is removed, so a list already longer than MaxItems shrinks by
        ' one per write.
        If LstRoutine.Items.Count > MaxItems Then
            LstRoutine.Items.RemoveAt(0)
            If FlowInd > 0 Then
                FlowInd = MaxItems - 1
            End If
        End If

        IsLoad = blst

        SaveFlag(True)

        Exit Sub

Err_:
        Resume Next
    End Sub

    ''' <summary>
    ''' Returns WriteRoutine's insertion index. With more than four items and an empty tag on the
    ''' second-to-last, items are removed from the end down to the selected index (or the last two
    ''' when nothing is selected), so the returned index equals the new count: 8 items with index 5
    ''' selected lose 3 and 5 is returned. Otherwise an unselected list of two or more returns its
    ''' count, and a selection returns its index, placing the new item ahead of it.
    ''' </summary>
    Private Function GetWriteSpot() As Integer

        Dim OK, li As Integer
        OK = LstRoutine.Items.Count
        li = LstRoutine.SelectedIndex
        If OK > 4 And CType(LstRoutine.Items(LstRoutine.Items.Count - 2), ListItem).ListItemTag.ToString = "" Then
            If li = -1 Then li = OK - 2
            For z = OK - 1 To li Step -1
                LstRoutine.Items.RemoveAt(LstRoutine.Items.Count - 1)
            Next z
        ElseIf li = -1 And OK > 1 Then
            li = OK
        End If
        Return li

    End Function

    ''' <summary>
    ''' Sums ListItemID over all items into OkCode, then prefixes the ID of the item after ind when
    ''' that is non-zero: IDs 4, 8, 0 with ind 0 give "8/12". When ind is the last index val keeps
    ''' the total, so a non-zero total reads as total/total.
    ''' </summary>
    Public Function GetRoutineBeats(ByVal ind As Integer) As String

        Dim val, num As Integer
        On Error Resume Next
        For num = 0 To LstRoutine.Items.Count - 1
            val = val + CType(LstRoutine.Items(num), ListItem).ListItemID
        Next
        OkCode = val
        If ind < LstRoutine.Items.Count - 1 Then val = CType(LstRoutine.Items(ind + 1), ListItem).ListItemID
        If val = 0 Then
            GetRoutineBeats = OkCode
        Else
            GetRoutineBeats = val & "/" & OkCode
        End If

    End Function

    ''' <summary>
    ''' If the item two above the selection has "W" as its fourth tag character, only the selection
    ''' moves up one; otherwise the routine is re-initialised and run to LastRInd - 1, using the Z
    ''' variant for a "Z" tag and the hex variants when HexMode is not -1.
    ''' </summary>
    Public Sub RevRout()

        Dim cnt As Integer
        On Error Resume Next
        If RevSilent Then
            LastRInd = LstRoutine.SelectedIndex
        Else
            LastRInd = LstRoutine.SelectedIndex - 1
        End If
        ' A LastRInd below 2 leaves everything unchanged.
        If LastRInd < 2 Then
            Exit Sub
        End If
        Reps = 0
        Dim ky = LstRoutine.SelectedIndex - 1
        If Mid(CType(LstRoutine.Items(ky - 1), ListItem).ListItemTag, 4, 1) = "W" Then
            LstRoutine.SelectedIndex = ky
        Else
            RMode = 1
            ChatBlock = True
            If HexMode = -1 Then
                Dim cs As String = Mid(CType(LstRoutine.Items(LastRInd - 1), ListItem).ListItemTag.ToString, 4, 1)
                Select Case cs
                    Case "Z"
                        ZInitMod(LastRInd - 1)
                    Case Else
                        InitRoutine(LastRInd - 1)
                End Select
                WMoved = True
                ChatBlock = True  'THIS UPDATES ALL THE DANCERS
                LstRoutine.SelectedIndex = -1
                ChatBlock = False
                RunRoutine(LastRInd - 1)
            Else
                HexInitRoutine(LastRInd - 1)
                LstRoutine.SelectedIndex = -1
                HexRunRoutine(LastRInd - 1)
            End If
            ChatBlock = False  'THIS UPDATES ALL THE DANCERS

            ' Frame 0 of ExFrames seeds each dancer's position and tag; the tag is ExDancer times
            ' 100 plus the third frame value, so dancer value 3 with frame value 7 gives 307.
            For cnt = 1 To DcNum
                VLeft(cnt) = ExFrames(0, cnt, 0)
                VTop(cnt) = ExFrames(0, cnt, 1)
                VTag(cnt) = ExDancer(cnt) * 100 + ExFrames(0, cnt, 2)
            Next
            WMoved = False

        End If

    End Sub

    ''' <summary>
    ''' Shows the test list; a mouse press on it hides it again.
    ''' </summary>
    Private Sub TestRoutine()
        On Error Resume Next
        LstTest.Visibility = Visibility.Visible
    End Sub

    Private Sub LstTest_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles LstTest.MouseDown
        On Error Resume Next
        LstTest.Visibility = Visibility.Hidden
    End Sub

    ''' <summary>
    ''' False restores grey and an empty tag; True sets salmon, Tag "X" and turns PlayMod off,
    ''' except while GrdExplore is shown, when nothing is marked.
    ''' </summary>
    Public Sub SaveFlag(Mark As Boolean)

        'A change has been made in the routine recorded
        On Error Resume Next
        Select Case Mark
            Case False
                BtRoutSave.Background = Brushes.LightGray
                BtRoutSave.Tag = ""
            Case True
                If GrdExplore.Visibility = Windows.Visibility.Visible Then Exit Sub
                PlayMod = False
                BtRoutSave.Background = Brushes.LightSalmon
                BtRoutSave.Tag = "X"
        End Select

    End Sub

    ''' <summary>
    ''' Returns True at once when the save button is grey, BtRoutPrompt's tag is empty or use is
    ''' unlicensed; otherwise asks through CallMessage and reads MsgCode: 1 stays, 3 clears the flag
    ''' and quits, 4 returns SavedRoutine's result, any other code returns False.
    ''' </summary>
    Public Function ReadyToQuit() As Boolean

        'Checks if routine has been saved before quitting a routine in review

        On Error Resume Next

        If BtRoutSave.Background Is Brushes.LightGray Or BtRoutPrompt.Tag.ToString = "" Then
            ReadyToQuit = True
            Exit Function
        End If

        If IsNotLicensed() Then Return True

        Msg = "Save Changes to Routine"
        Msg = Msg & vbCrLf & vbCrLf & "'" & BoxRoutine.Text & "'?"
        CallMessage(2, 13, 4, "Save Routine", "")
        Select Case MsgCode
            Case 1
                ReadyToQuit = False
            Case 3
                SaveFlag(False)
                ReadyToQuit = True
            Case 4
                ReadyToQuit = SavedRoutine()
        End Select
        Exit Function

    End Function

    ''' <summary>
    ''' Each sender returns False (not blocked) when its condition holds; every other case, unknown
    ''' senders included, beeps through VBeep(5) and returns True. A visible GrdAsym sets snd, which
    ''' blocks every sender except ModOpen, AppMod and Asym.
    ''' </summary>
    Public Function BlockedInMode(sender As String) As Boolean

        'Prevent certain introductions and mode changes while in review

        Dim snd As Boolean
        On Error Resume Next
        If GrdAsym.Visibility = Windows.Visibility.Visible Then
            snd = True
        End If
        Select Case sender
            Case "Intro", "Mini"
                If CrtMode = 0 And Not snd Then
                    Return False
                End If
            Case "ModOpen"
                If CrtMode = 0 Or CPMode Then
                    Return False
                End If
            Case "AppMod"
                If CrtMode = 0 Then
                    Return False
                End If
            Case "RevOnOff"
                If CrtMode = 0 And HexMode = -1 And Not snd Then
                    If LayoutMode = 1 Or LayoutMode = 2 Then
                        Return False
                    End If
                End If
            Case "ManOn"
                If CrtMode = 0 And Not snd Then
                    If LayoutMode = 1 Or LayoutMode = 2 Then
                        Return False
                    End If
                End If
            Case "Asym"
                If CrtMode = 0 And HexMode = -1 Then
                    If LayoutMode = 1 Or LayoutMode = 2 Then
                        Return False
                    End If
                End If
            ' Explore is allowed in CrtMode 0 or 1 whenever LayoutMode is not 3.
            Case "Explore"
                If LayoutMode <> 3 And Not snd Then
                    If CrtMode < 2 Then
                        Return False
                    End If
                End If
        End Select
        VBeep(5)
        Return True

    End Function

    ''' <summary>
    ''' Saves only when Exec and RMode are zero and neither MRun nor MLoad is set; SavedRoutine's
    ''' result is discarded.
    ''' </summary>
    Public Sub RoutSave()
        On Error Resume Next
        If Exec > 0 Or RMode > 0 Or MRun Or MLoad Then Exit Sub
        SavedRoutine()
    End Sub

End Class
