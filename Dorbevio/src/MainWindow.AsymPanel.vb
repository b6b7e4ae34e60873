' Drives the asymmetric panel of the main window: opening and closing it, choosing a region,
' bridge or action through clickable labels, resetting the Z/M state, and filling the two
' combi-mode slots from a fixed-width routine string. Most label handlers follow the same path:
' they set YRegLab's content and tag or a label highlight, then call YCode and YCalls(SquForm),
' and many finish with ShowState. Selection state lives in label backgrounds, with GetColor(2) for
' selected and GetColor(1) for unselected, and some checks compare those brushes by reference with
' Is. Almost every routine runs under On Error Resume Next, so a failing statement is skipped and
' the rest of the routine still runs.
Imports SharpGL
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Speech.Synthesis
Imports Microsoft.Win32
Imports System.Windows.Threading
Imports System.Windows.Interop

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Opens the panel in its first view. If no arrangement is selected yet it falls back to
    ''' arrangement 1 before the region number is shown, so GetArrTag always gets a nonzero index
    ''' here.
    ''' </summary>
    Private Sub YStart()
        On Error Resume Next
        If BlockedInMode("Asym") Then Exit Sub
        ModeReset(True)
        YOpen(1)
        If SelArr = 0 Then
            SelArr = 1
            SetFasrLabs("R")
        End If
        YRegLab.Content = YRegNum(GetArrTag(SelArr))
        ' An empty tag marks the region label as showing a whole-arrangement number rather than a
        ' chosen bridge label's Uid.
        YRegLab.Tag = ""
        YCode()
        YCalls(SquForm)
    End Sub

    ''' <summary>
    ''' Asymmetric mode counts as on only for CrtMode 7, 8 or 9.
    ''' </summary>
    Private Function AsymIsOn() As Boolean
        On Error Resume Next
        If CrtMode = 7 Or CrtMode = 8 Or CrtMode = 9 Then
            AsymIsOn = True
            Exit Function
        End If
        AsymIsOn = False
    End Function


#Region "Window Buttons"

    ''' <summary>
    ''' Closes straight away when no mode is active or fewer than four routine items precede the
    ''' selection. Otherwise it inspects the item two places above the selection. A tag with "." as
    ''' its fourth character and a name not starting with "#" counts as a resolved position.
    ''' </summary>
    Private Sub YClose_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles YClose.Click
        Dim i, selindex As Integer
        Dim csct, rout As String
        rout = "" : csct = ""
        On Error Resume Next
        selindex = LstRoutine.SelectedIndex
        If CrtMode = 0 Or selindex < 4 Then
            YOpen(0)
            Exit Sub
        End If
        rout = CType(LstRoutine.Items(selindex - 2), ListItem).ListItemTag.ToString
        csct = CType(LstRoutine.Items(selindex - 2), ListItem).ListItemNme.ToString
        If Mid(rout, 4, 1) = "." And Mid(csct, 1, 1) <> "#" Then
            YOpen(0)
            Exit Sub
        End If

        Msg = "Asymmetric state is not resolved. Return to where you last started asymmetric mode?"
        Msg += vbNewLine + vbNewLine + "-asymmetric calls will be backed up-"
        ' MsgCode 3 from the dialog cancels, which leaves the panel open and the routine
        ' untouched.
        CallMessage(2, 12, 3, "Exit Asym", "")
        If MsgCode = 3 Then Exit Sub
        RoutBackup()
        If selindex > 3 Then
            ' Walks back to the nearest resolved item and selects two places below it, keeping the
            ' same offset the entry check uses. For example, a match at index 5 selects index 7,
            ' whose item at selection minus 2 is index 5 again.
            For i = selindex To 1 Step -1
                rout = CType(LstRoutine.Items(i), ListItem).ListItemTag.ToString
                csct = CType(LstRoutine.Items(i), ListItem).ListItemNme.ToString
                If Mid(rout, 4, 1) = "." And Mid(csct, 1, 1) <> "#" Then
                    LstRoutine.SelectedIndex = i + 2
                    LstRoutine.ScrollIntoView(LstRoutine.Items(i))
                    Exit For
                End If
            Next
        End If
        YOpen(0)
    End Sub

    ''' <summary>
    ''' Toggles the region grid and swaps the arrow image to match its new visibility.
    ''' </summary>
    Private Sub YSetup_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles YSetup.MouseDown
        On Error Resume Next
        If GrdRegion.Visibility = Windows.Visibility.Hidden Then
            GrdRegion.Visibility = Windows.Visibility.Visible
            YSetup.Source = ImgUp.Source
        Else
            GrdRegion.Visibility = Windows.Visibility.Hidden
            YSetup.Source = ImgDown.Source
        End If

    End Sub

    ''' <summary>
    ''' Ignored during loading. Unchecking clears the Z-mode label and the CMPLane and CMCall picks
    ''' before relisting.
    ''' </summary>
    Private Sub YZMCheck_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles YZMCheck.Click
        On Error Resume Next
        If IsLoad Then Exit Sub
        Select Case YZMCheck.IsChecked
            Case False
                ZModeLabel.Visibility = Windows.Visibility.Hidden
                ZModeLabel.Content = ""
                ZModeLabel.Background = GetColor(0)
                CMPLane = 0 : CMCall = 0
                ListCalls(ZForm)
            Case True
                ZModeLabel.Visibility = Windows.Visibility.Visible
                ZModeLabel.Content = "Select Call [A]"
                ' The list is built with ZMode set to ZRot, and only afterwards does the mode
                ' switch to CSpl. Reversing these two assignments would list calls in the wrong
                ' mode.
                ZMode = CallMode.ZRot : ListCalls(ZForm)
                ZMode = CallMode.CSpl
        End Select
    End Sub

    Private Sub YZMCheck_Unchecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles YZMCheck.Unchecked

    End Sub

    Private Sub BtYFlip_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles BtYFlip.Click
        On Error Resume Next
        ' Flipped cycles through 0 to 3; from 3 the increment gives 4, which wraps to 0.
        Flipped += 1
        If Flipped > 3 Then Flipped = 0
        SetFasrLabs("F")
        ShowState(1, 3)
    End Sub

#End Region

#Region "Labels"

    ''' <summary>
    ''' Shared click handler for several label groups, dispatched on the first five characters of
    ''' the label's name. The digits after position five become tagindex, so "RegionLabel2" becomes
    ''' "YRLab2" with tagindex 2, and "YBLab10" gives 10. Five-character names such as "YReg0" and
    ''' "YFind" leave tagindex at 0. The relay flag picks ShowState(0, 3) for region and arrangement
    ''' changes and ShowState(1, 3) for the others.
    ''' </summary>
    Private Sub RegLabels(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim t1 As String, tagindex As Integer
        Dim lb As Label, relay As Boolean
        Dim i, arrNum, lbVal As Integer
        Dim tg As String : tg = ""
        On Error GoTo L0
        lb = sender
        ' The region labels RegionLabel0-2 are read as YRLab0-2.
        t1 = Replace(lb.Name, "RegionLabel", "YRLab")
        If Len(t1) > 5 Then tagindex = CInt(Mid(t1, 6))
        Select Case Mid(t1, 1, 5)

            Case "YRLab"
                ' Region 0 shows the arrangement's region number, while regions 1 and 2 preselect
                ' the first label of their bridge group (YBLab1 or YBLab9).
                YOpen(tagindex + 1)
                Select Case tagindex
                    Case 0
                        tg = GetArrTag(CInt(YReg0.Content.ToString))
                        YRegLab.Content = CStr(YRegNum(tg))
                        YRegLab.Tag = ""
                    Case 1
                        YBLab1.Background = GetColor(2)
                        YRegLab.Tag = YBLab1.Uid
                        YRegLab.Content = YBLab1.Content.ToString
                    Case 2
                        YBLab9.Background = GetColor(2)
                        YRegLab.Tag = YBLab9.Uid
                        YRegLab.Content = YBLab9.Content.ToString
                End Select
                relay = True
            Case "YReg0"
                ' Arrangement number cycles 1 to 6, so 6 becomes 7 and wraps to 1.
                arrNum = CInt(YReg0.Content.ToString) + 1
                If arrNum > 6 Then arrNum = 1
                YReg0.Content = CStr(arrNum)
                tg = GetArrTag(arrNum)
                YRegLab.Content = CStr(YRegNum(tg))
                YRegLab.Tag = ""
                relay = True
            Case "YBLab"
                ' Labels 1 to 8 and 9 to 12 form two separate groups; only the clicked label's
                ' group is cleared before the clicked label is highlighted.
                Select Case tagindex - 1
                    Case 0 To 7
                        For i = 1 To 8
                            lb = CType(GrdAsym.FindName("YBLab" & i.ToString), Label)
                            lb.Background = GetColor(1)
                        Next
                    Case 8 To 11
                        For i = 9 To 12
                            lb = CType(GrdAsym.FindName("YBLab" & i.ToString), Label)
                            lb.Background = GetColor(1)
                        Next
                End Select
                lb = CType(GrdAsym.FindName("YBLab" & tagindex.ToString), Label)
                ' The reference comparison with the GetColor(0) brush exits before YCode runs, so
                ' a label painted with that brush never becomes the selection.
                If lb.Background Is GetColor(0) Then Exit Sub
                lb.Background = GetColor(2)
                YRegLab.Content = lb.Content.ToString
                YRegLab.Tag = lb.Uid
            Case "YFind"
                ' The find counter cycles 0 to 8, and YBridgeSet turns each value into the index
                ' of the bridge label to show.
                lbVal = CInt(YFind.Content.ToString) + 1
                If lbVal > 8 Then lbVal = 0
                YFind.Content = CStr(lbVal)

                tagindex = YBridgeSet(lbVal)
                lb = CType(GrdAsym.FindName("YBLab" & tagindex.ToString), Label)

                YRegLab.Content = lb.Content.ToString
                YRegLab.Tag = lb.Uid
        End Select

        YCode()
        YCalls(SquForm)
        Select Case relay
            Case False
                ShowState(1, 3)
            Case True
                ShowState(0, 3)
        End Select
        Exit Sub
' Any error resumes at the statement after the one that failed, so the refresh calls still run.
L0:
        Resume Next
    End Sub

    ''' <summary>
    ''' The button's last name character picks the YRegCt entry, so a name ending in "3" reads index
    ''' 2. Nothing changes when that entry is empty or MsgCode is 0.
    ''' </summary>
    Private Sub YScroll(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim btn As Button, regText As String, ind, btnNo As Integer
        Dim lb As Label
        regText = ""
        On Error Resume Next
        btn = sender
        btnNo = CInt(Right(btn.Name, 1))
        regText = YRegCt(btnNo - 1)
        If regText = "" Or MsgCode = 0 Then Exit Sub
        ' Only the group whose region label is highlighted is repainted. Within it, the label
        ' whose numeric content equals MsgCode gets the selected colour and the rest are cleared.
        If RegionLabel1.Background Is GetColor(2) Then
            For ind = 1 To 8
                lb = CType(GrdAsym.FindName("YBLab" & ind.ToString), Label)
                If CInt(lb.Content.ToString) = MsgCode Then
                    lb.Background = GetColor(2)
                Else
                    lb.Background = GetColor(1)
                End If
            Next
        End If
        If RegionLabel2.Background Is GetColor(2) Then
            For ind = 9 To 12
                lb = CType(GrdAsym.FindName("YBLab" & ind.ToString), Label)
                If CInt(lb.Content.ToString) = MsgCode Then
                    lb.Background = GetColor(2)
                Else
                    lb.Background = GetColor(1)
                End If
            Next
        End If

        YCode()
        YCalls(SquForm)
        ShowState(1, 3)
    End Sub

    Private Sub YActs(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim ind As Integer
        On Error Resume Next
        ' Characters from position 8 onward follow the seven-letter prefix "YActLab", so
        ' "YActLab3" gives 3.
        ind = CInt(Mid(CType(sender, Label).Name, 8))
        YClick(ind)
    End Sub
    ''' <summary>
    ''' Keeps exactly one action label highlighted and copies its tag into LbKeyAct before the code
    ''' and call list are refreshed.
    ''' </summary>
    Private Sub YClick(ByVal ind As Integer)
        Dim lb As Label
        On Error Resume Next
        ResetYActLabs()
        lb = CType(GrdAsym.FindName("YActLab" & ind.ToString), Label)

        lb.Background = GetColor(2)

        LbKeyAct.Content = lb.Tag.ToString

        YCode()
        YCalls(SquForm)
    End Sub
    Private Sub ResetYActLabs()
        On Error Resume Next
        YActLab0.Background = GetColor(1)
        YActLab1.Background = GetColor(1)
        YActLab2.Background = GetColor(1)
        YActLab3.Background = GetColor(1)
        YActLab4.Background = GetColor(1)
        YActLab5.Background = GetColor(1)
        YActLab6.Background = GetColor(1)
        YActLab7.Background = GetColor(1)
        YActLab8.Background = GetColor(1)
    End Sub
    ''' <summary>
    ''' Returns Z-mode to its empty state: hides the Z controls and unchecks the box, zeroes the
    ''' form, arrangement, mode and plane fields, clears the per-shell arrays for indices 1 to 8,
    ''' and blanks both form labels.
    ''' </summary>
    Private Sub ZReset()
        Dim i As Integer
        On Error Resume Next
        LastPlne = 0
        ZModeLabel.Visibility = Windows.Visibility.Hidden
        YZMCheck.Visibility = Windows.Visibility.Hidden
        YZMCheck.IsChecked = False
        CMCall = 0
        ZModeLabel.Content = ""
        ZModeLabel.Background = GetColor(0)
        ZForm = 0 : MForm = 0 : ZArr = 0 : MArr = 0 : ZMode = 0 : ZEnd = 0 : ZPlane = 0
        ZClick(0)
        ZPlaneImage1.Visibility = Windows.Visibility.Visible
        ZPlaneImage2.Visibility = Windows.Visibility.Visible
        ZPlaneImage3.Visibility = Windows.Visibility.Visible
        ZPlaneImage4.Visibility = Windows.Visibility.Visible
        For i = 1 To 8
            ZShell(i) = 0 : MShell(i) = 0 : ZPos(i) = 0 : MPos(i) = 0 : ShAct(i) = 0
        Next
        ZFormLabel.Background = Brushes.Lavender
        MFormLabel.Background = Brushes.Lavender
        ZFormLabel.Content = ""
        MFormLabel.Content = ""
    End Sub

#End Region

#Region "Combi Mode"
    ''' <summary>
    ''' Fills the combi slots from a fixed-width string. Characters 1-3 hold the first call and 5-7
    ''' the arrangement, 9-11 its action code, 20-21 its limit ID, and 22-24 the second call with
    ''' 26-28 and 29-30 its code and limit. Characters 31 and 32 hold the two fractions. A call
    ''' number of 0 leaves that slot unchanged.
    ''' </summary>
    Private Sub CMInitRoutine(ByVal RStr As String)
        Dim n As Integer
        Dim i, arr, index As Integer
        Dim fr As String : fr = ""
        Dim actName As String : actName = ""
        On Error GoTo L0
        CMOnOFF(1)
        arr = CInt(Mid(RStr, 5, 3))
        n = CInt(Mid(RStr, 1, 3))
        If n > 0 Then
            actName = GetActNameFromCode(Mid(RStr, 9, 3), arr, False) & " "
            ' GetActNameFromCode's result gets a trailing space appended, so "ALL " means no
            ' action prefix is shown.
            If actName = "ALL " Then
                CombiLabel1.Content = CallArray(n).ShortName
            Else
                CombiLabel1.Content = actName & CallArray(n).ShortName
            End If
            ' The tag starts with call and arrangement packed into six digits: call 12 with
            ' arrangement 3 gives "012003".
            CombiLabel1.Tag = Format(n * 1000 + arr, "000000") & Mid(RStr, 8, 4) & AltActs & actName
            index = CInt(Mid(RStr, 20, 2))
            For i = 0 To CMLimit1.Items.Count - 1
                If CType(CMLimit1.Items(i), ListItem).ListItemID = index Then
                    CMLimit1.SelectedIndex = i
                    Exit For
                End If
            Next

            fr = Mid(RStr, 31, 1)
            If IsNumeric(fr) Then
                fr = CMGetFraction(fr)
            End If

            ' Letters map to slider values from 'a' = 1. A digit is first turned into a letter, so
            ' "3" becomes "f" and gives 6.
            CMScroll1.Value = Asc(fr) - 96
        End If
        n = CInt(Mid(RStr, 22, 3))
        If n > 0 Then
            actName = GetActNameFromCode(Mid(RStr, 26, 3), arr, False) & " "
            If actName = "ALL " Then
                CombiLabel2.Content = CallArray(n).ShortName
            Else
                CombiLabel2.Content = actName & CallArray(n).ShortName
            End If
            CombiLabel2.Tag = Format(n * 1000 + arr, "000000") & Mid(RStr, 25, 4) & AltActs & actName
            index = CInt(Mid(RStr, 29, 2))
            For i = 0 To CMLimit1.Items.Count - 1
                If CType(CMLimit2.Items(i), ListItem).ListItemID = index Then
                    CMLimit2.SelectedIndex = i
                    Exit For
                End If
            Next

            fr = Mid(RStr, 32, 1)
            If IsNumeric(fr) Then
                fr = CMGetFraction(fr)
            End If
            CMScroll2.Value = Asc(fr) - 96

        End If
        Exit Sub
L0:
        Resume Next
    End Sub

    ''' <summary>
    ''' GrdCombiMode's tag says which slot is being filled. After filling it, CMSelectLab is given
    ''' the other slot's number.
    ''' </summary>
    Private Sub CMSetTags(ByVal CallID As Integer, ByVal FormID As Integer)
        On Error Resume Next

        Select Case GrdCombiMode.Tag.ToString
            Case "1"

                If CrtActName = "ALL " Then
                    CombiLabel1.Content = CallArray(CallID).ShortName
                Else
                    CombiLabel1.Content = CrtActName & CallArray(CallID).ShortName
                End If
                CombiLabel1.Tag = Format(CallID * 1000 + FormID, "000000") & ActCode & AltActs & CrtActName
                CMSelectLab(2)
            Case "2"

                If CrtActName = "ALL " Then
                    CombiLabel2.Content = CallArray(CallID).ShortName
                Else
                    CombiLabel2.Content = CrtActName & CallArray(CallID).ShortName
                End If
                CombiLabel2.Tag = Format(CallID * 1000 + FormID, "000000") & ActCode & AltActs & CrtActName
                CMSelectLab(1)
        End Select

    End Sub

    ''' <summary>
    ''' Digits 2, 3, 4 and 6 map to d, f, h and l, which become slider values 4, 6, 8 and 12.
    ''' Non-numeric input is returned as given.
    ''' </summary>
    Public Function CMGetFraction(ByVal fract As String) As String
        On Error Resume Next
        If IsNumeric(fract) Then
            Select Case fract
                Case "2"
                    CMGetFraction = "d"
                    Exit Function
                Case "3"
                    CMGetFraction = "f"
                    Exit Function
                Case "4"
                    CMGetFraction = "h"
                    Exit Function
                Case "6"
                    CMGetFraction = "l"
                    Exit Function
            End Select
        Else
            CMGetFraction = fract
        End If
    End Function
    ''' <summary>
    ''' Scales the draw scroll position onto a 0 to 12 range. With Maximum 100, CMLen(1) 20 and
    ''' Value 90, the result is Int(90 / 180 * 12) = 6.
    ''' </summary>
    Private Sub CMGetSlider(ByVal i As Integer)
        Dim newval, h, maxval, slideVal As Integer
        h = CMLen(1)
        slideVal = CInt(DrawScroll.Value)
        maxval = CInt(DrawScroll.Maximum)
        On Error Resume Next
        newval = Int(slideVal / ((maxval - h) + maxval) * 12)
        Select Case i
            Case 1
                CMScroll1.Value = newval
            Case 2
                CMScroll2.Value = newval
        End Select
    End Sub

#End Region

End Class
