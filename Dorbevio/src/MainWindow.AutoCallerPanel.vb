' Drives the Auto Caller panel. Clicks on tagged labels go through AutoLabs, which clears form and
' list state, checks the square mode and the pause flag, then passes the option number to
' SetAutoLabs. SetAutoLabs accepts options 1 to 4 only when the current square meets that option's
' condition and otherwise falls back to 0. MarkLab then highlights the matching label, and
' AutoCall runs for 1 to 4. AutoLabs tests the shared Gainsboro brush that MarkLab assigns to tell
' whether a mode is still active.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Threading
Imports Microsoft.Win32

Partial Public Class MainWindow
    Inherits Window

    Dim CallTimeFlag As Integer
    ''' <summary>
    ''' Repeat counter for option 9 in SetAutoLabs: values 1 to 32 trigger another pass and an
    ''' increment, and any other value is reset to 0; AutoLabs option 0 zeroes it.
    ''' </summary>
    Dim CTArr As Integer

    ''' <summary>
    ''' Each label's Tag holds the option number. Under On Error Resume Next, a source that is not a
    ''' Label or a non-numeric Tag leaves Ind at 0, so the click is handled as option 0.
    ''' </summary>
    Private Sub AutoLabs(sender As Object, e As RoutedEventArgs)
        On Error Resume Next

        Dim Ind, i As Integer
        Ind = CType(CType(e.Source, Label).Tag.ToString, Integer)

        ' Options 1 to 4 start a fresh call: FormList entries 0 to 18, LastUsed and ActsAdd are
        ' cleared, and the preference, forms and calls grids are hidden.
        If Ind > 0 And Ind < 5 Then
            For i = 0 To 18
                FormList(i) = 0
            Next
            LastUsed = "" : ActsAdd = ""
            GrdPref.Visibility = Windows.Visibility.Hidden
            GrdMyFormsList.Visibility = Windows.Visibility.Hidden
            GrdMyCallsList.Visibility = Windows.Visibility.Hidden
        End If

        ' Option 0 resets the counters and may ask about Advance calls first; outside CrtMode 0,
        ' or with CPMode on, it shows a message and stops.
        If Ind = 0 Then
            CTArr = 0 : MvInOut = 0 : CallTimeFlag = 0
            Call AutoStandardMsg()
            If CrtMode <> 0 Or CPMode Then
                Msg = "Auto Caller can only be used in normal Square Mode."
                CallMessage(1, 2, 2, "Auto Caller", "")
                Exit Sub
            End If
        End If

        If Ind <> 5 Then
            ' Image9 holds Tag "0" while the auto caller is paused (AutoStopStart), and options
            ' 0 to 4 and 6 then do nothing.
            If Image9.Tag.ToString = "0" Then Exit Sub
            ' A label whose background is not the shared Gainsboro brush is still highlighted, so
            ' the square is reset through option 6. These are reference comparisons, and after the
            ' first reset MarkLab leaves all four grey, so at most one reset happens here.
            If AutoOptSel.IsChecked Or AutoOptOnly.IsChecked Then
                If Not LbAutoOp.Background Is Brushes.Gainsboro Then SetAutoLabs(6)
                If Not LbAutoUp.Background Is Brushes.Gainsboro Then SetAutoLabs(6)
                If Not LbAutoOn.Background Is Brushes.Gainsboro Then SetAutoLabs(6)
                If Not LbAutoOut.Background Is Brushes.Gainsboro Then SetAutoLabs(6)
            End If
        End If

        If Ind = 6 Then SetAutoLabs(6)
        SetAutoLabs(Ind)

    End Sub

    ''' <summary>
    ''' Unchecking either of the AutoModCust/AutoModSamp pair checks the other, so the user cannot
    ''' leave both unchecked.
    ''' </summary>
    Private Sub AutoModCust_Unchecked(sender As Object, e As RoutedEventArgs) Handles AutoModCust.Unchecked

        On Error Resume Next

        AutoModSamp.IsChecked = True

    End Sub

    Private Sub AutoModSamp_Unchecked(sender As Object, e As RoutedEventArgs) Handles AutoModSamp.Unchecked

        On Error Resume Next

        AutoModCust.IsChecked = True

    End Sub

    Private Sub ChkA_Checked(sender As Object, e As RoutedEventArgs) Handles AdvanceCallsCheckBox.Checked

        On Error Resume Next

        If WinLoaded Then Call AutoStandardMsg()

    End Sub

    Private Sub AutoOptStandard_Checked(sender As Object, e As RoutedEventArgs) Handles AutoOptStandard.Checked

        On Error Resume Next

        If WinLoaded Then Call AutoStandardMsg()

    End Sub

    ''' <summary>
    ''' Only asks when the standard option is ticked and the third character of CallGroups is "1". A
    ''' reply that sets MsgCode to 4 unticks Advance calls, rebuilds CallGroups and hides the calls
    ''' grid.
    ''' </summary>
    Private Sub AutoStandardMsg()

        On Error Resume Next

        If AutoOptStandard.IsChecked Then
            If Mid(CallGroups, 3, 1) = "1" Then
                Msg = "'Limit to Normal Applications' in AutoCaller will not apply to Advance calls."
                Msg = Msg & vbNewLine & vbNewLine & "Turn Advance calls off?"
                CallMessage(2, 12, 4, "Normal Applications", "")
                If MsgCode = 4 Then
                    AdvanceCallsCheckBox.IsChecked = False
                    Call SetCallGroups()
                    GrdCalls.Visibility = Windows.Visibility.Hidden
                End If
            End If
        End If

    End Sub

    Private Sub AutoNum_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles AutoNum.ValueChanged
        On Error Resume Next

        ' CInt rounds to the nearest even number, so 2.5 shows as "2".
        If WinLoaded Then AutoNumLab.Content = CInt(AutoNum.Value).ToString

    End Sub

    ''' <summary>
    ''' Ends by highlighting AutoMode's label, then beeps for 5 or runs AutoCall for 1 to 4; cases
    ''' that change index to 0 or -1 suppress that final action.
    ''' </summary>
    Private Sub SetAutoLabs(index As Integer)
        On Error Resume Next

        ModAllowed = True

        Select Case index
            Case 0
                AutoMode = 0
                Call GetShadows("")

                If LayoutMode = 1 Or LayoutMode = 2 Then
                    If HexMode = -1 Then
                        Call HidePanels()
                        GrdAutoCall.Visibility = Windows.Visibility.Visible
                        Call MarkLab(0)
                    End If
                End If
            Case 1 To 2
                AutoMode = 0
                ' For example, SelArr 1, RotB 1 and RotG 1 pass the sum test, while 2, 0 and 0
                ' fail; on failure index becomes 0, so AutoCall is skipped.
                If SquForm = 2 And (SelArr + RotB + RotG) = 3 And BPlace = GPlace Then
                    AutoMode = index
                    Call GetShadows("AM")
                    Autos = CInt(AutoNum.Value)
                    ' Str puts a leading space before a non-negative number.
                    AutoRemLab.Content = Str(Autos)
                Else
                    index = 0
                    Call GetShadows("")
                End If

            Case 3 To 4
                AutoMode = 0

                If GetFGroup(SquForm, False) > 5 Then
                    AutoMode = index
                    Call GetShadows("AM")
                    Autos = CInt(AutoNum.Value)
                    AutoRemLab.Content = Str(Autos)
                Else

                    index = 0
                    Call GetShadows("")

                End If

            Case 5
                AutoMode = 0
                Call GetShadows("")

            Case 6
                AutoMode = 0
                Call GetShadows("")
                Call MarkLab(0)
                Call ResetSquare()
                GrdAutoCall.Visibility = Windows.Visibility.Visible
                Call VBeep(4)
                ' -1 matches neither case of the final Select, so no beep or call follows the
                ' reset.
                index = -1

            Case 7
                AutoMode = 0
                Call GetShadows("")
                Call MarkLab(0)
                GrdAutoCall.Visibility = Windows.Visibility.Hidden
                GetShadows("")
                VBeep(4)
                index = -1

            Case 9
                Call GetShadows("")
                LbAutoOp.Background = Brushes.Gainsboro
                LbAutoUp.Background = Brushes.Gainsboro
                LbAutoOn.Background = Brushes.Gainsboro
                LbAutoOut.Background = Brushes.Gainsboro

                ' While CTArr is 1 to 32, this waits three seconds, increments it, resets the
                ' square and restarts option 1 recursively. Starting from 1, that allows 32
                ' restarts before 33 leaves the range and is zeroed. AutoMode is left untouched by
                ' option 9.
                If CTArr > 0 And CTArr < 33 Then
                    Call Sleep(3000)
                    CTArr += 1
                    Call ResetSquare()
                    Me.GrdAutoCall.Visibility = Windows.Visibility.Visible
                    Call SetAutoLabs(1)
                Else
                    CTArr = 0
                End If
        End Select

        Call MarkLab(AutoMode)

        '*******************************************

        Select Case index
            Case 5
                Call VBeep(5)
            Case 1 To 4
                Call AutoCall()
        End Select

    End Sub

    ''' <summary>
    ''' Greys all four labels, then colours the one for 1 to 4 with GetColor(6); any other value
    ''' leaves all four grey.
    ''' </summary>
    Private Sub MarkLab(ind As Integer)
        On Error Resume Next

        LbAutoOp.Background = Brushes.Gainsboro
        LbAutoUp.Background = Brushes.Gainsboro
        LbAutoOn.Background = Brushes.Gainsboro
        LbAutoOut.Background = Brushes.Gainsboro

        Select Case ind
            Case 1
                LbAutoOp.Background = GetColor(6)
            Case 2
                LbAutoUp.Background = GetColor(6)
            Case 3
                LbAutoOn.Background = GetColor(6)
            Case 4
                LbAutoOut.Background = GetColor(6)
        End Select

    End Sub

End Class
