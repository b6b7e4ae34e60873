' Routes numeric commands, with an optional text argument, to the window's controls: it selects
' list entries, toggles check boxes, picks option buttons, scrolls, and runs button or image
' handlers as if they were clicked. WindowCommand is the single entry point. Each call first halts
' scrolling, then drops any command the current edit state does not allow, then branches on the
' ID. Scrolling started by one command therefore lasts only until the next command arrives. Option
' Compare Text makes string comparisons in the file ignore case.
Option Compare Text

Imports System.Windows.Media.Animation
Imports System.Windows.Threading
Imports System.Speech.Synthesis
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class MainWindow2
    Inherits System.Windows.Window

    ''' <summary>
    ''' Declared WithEvents so that Handles clauses can bind event handlers to these labels.
    ''' </summary>
    Friend WithEvents Label3 As Label
    Friend WithEvents Label4 As Label
    Friend WithEvents Label5 As Label

    ''' <summary>
    ''' ID 0 selects a pattern by the name in CmdTxt, IDs below 1400 select a command by its ID, and
    ''' IDs from 1401 up map to fixed actions; CmdTxt is read only for ID 0.
    ''' </summary>
    Public Sub WindowCommand(ByVal ID As Integer, ByVal CmdTxt As String)

        ' The timer stops before the edit-state check, so even a rejected command halts scrolling;
        ' 1407 and 1408 restart it below.
        ScrlTimer.Stop()

        ' AndAlso binds tighter than OrElse, so there are two rejection rules. Outside edit mode
        ' only 1401-1406 and 1452-1453 pass. While ModEdit is above zero only 0, 1401-1406, 1416,
        ' 1446-1450 and 1452-1453 pass. For example, 1407 is dropped outside edit mode, and 1420
        ' is dropped in edit mode when ModEdit is 1.
        If Not EditMode AndAlso Not (ID >= 1401 AndAlso ID <= 1406 OrElse ID >= 1452 AndAlso ID <= 1453) OrElse ModEdit > 0 AndAlso Not (ID = 0 OrElse ID >= 1401 AndAlso ID <= 1406 OrElse ID = 1416 OrElse ID >= 1446 AndAlso ID <= 1450 OrElse ID >= 1452 AndAlso ID <= 1453) Then Return
        Select Case ID

            ' Zero also satisfies Is < 1400, and Select Case takes the first matching case, so
            ' this case must stay above that one.
            Case Is = 0

                ' The first case-insensitive name match wins; with no match the current selection
                ' stays as it is.
                For i As Integer = 0 To LstPatter.Items.Count - 1
                    If DirectCast(LstPatter.Items.Item(i), MainModule.ListItem).ListItemNme.ToLower = CmdTxt.ToLower Then
                        LstPatter.SelectedIndex = i
                        Exit For
                    End If
                Next

            Case Is < 1400

                ' The first entry whose ListItemID equals ID is selected; an unknown ID changes
                ' nothing.
                For i As Integer = 0 To LstCommands.Items.Count - 1
                    If DirectCast(LstCommands.Items.Item(i), MainModule.ListItem).ListItemID = ID Then

                        LstCommands.SelectedIndex = i
                        Exit For
                    End If
                Next

            Case Is = 1401

                SetPause(True)

            Case Is = 1402

            Case Is = 1403

                ' 1403 also passes the guard in edit mode, so this check limits it to running
                ' outside edit mode, where it shows the voice window before opening the editor.
                If Not EditMode Then

                    ShowWinVoice(True)
                    OpenEditor(True)

                End If

            Case Is = 1404

                CloseEditor()

            Case Is = 1405

                ' IsChecked is a nullable Boolean, so for an indeterminate box this test yields
                ' Nothing and the If does not run. Otherwise the box is set only when it differs,
                ' which makes 1405 and 1406 plain on and off commands.
                If Not ChkOnTop.IsChecked Then

                    ChkOnTop.IsChecked = True

                End If

            Case Is = 1406

                If ChkOnTop.IsChecked Then

                    ChkOnTop.IsChecked = False

                End If

            Case Is = 1407

                ScrlMode = 1

                ScrlTimer.Start()

            Case Is = 1408

                ScrlMode = 2

                ScrlTimer.Start()

            Case Is = 1409

                ScrollToTop()

            Case Is = 1410

                ScrollToBottom()

            Case Is = 1411

                If Not ChkEnable.IsChecked Then

                    ChkEnable.IsChecked = True

                End If

            Case Is = 1412

                If ChkEnable.IsChecked Then

                    ChkEnable.IsChecked = False

                End If

            Case Is = 1413

                If Not ChkAlias.IsChecked Then

                    ChkAlias.IsChecked = True

                End If

            Case Is = 1414

                If ChkAlias.IsChecked Then

                    ChkAlias.IsChecked = False

                End If

            Case Is = 1415

                ' Names are restored and the save flag is cleared only when CmdChanged reports
                ' changed command names.
                If CmdChanged Then

                    RestoreCommandNames()

                    SaveFlag(False)

                End If

            Case Is = 1416

                SaveOK()

            Case Is = 1320, 1321, 1322, 1323
            Case Is = 1420

                ' Clearing first guarantees a False-to-True change, so Checked fires even if the
                ' option was already selected; IsBlocked is True only during the clearing. The
                ' same pattern serves 1421-1428.
                IsBlocked = True
                OptTypeAll.IsChecked = False
                IsBlocked = False
                OptTypeAll.IsChecked = True

            Case Is = 1421

                IsBlocked = True
                OptTypeCalls.IsChecked = False
                IsBlocked = False
                OptTypeCalls.IsChecked = True

            Case Is = 1422

                IsBlocked = True
                OptTypeActs.IsChecked = False
                IsBlocked = False
                OptTypeActs.IsChecked = True

            Case Is = 1423

                ' Passing the control as sender reuses its click handler, so the command acts like
                ' a click on it; 1457 makes the same call.
                Buttons(BtPatter, New RoutedEventArgs())

            Case Is = 1424

                IsBlocked = True
                OptTypeDorbevio.IsChecked = False
                IsBlocked = False
                OptTypeDorbevio.IsChecked = True

            Case Is = 1425

                IsBlocked = True
                OptTypeWinVoice.IsChecked = False
                IsBlocked = False
                OptTypeWinVoice.IsChecked = True

            Case Is = 1426

                ' The calls sub-option is set while IsBlocked is still True, then OptTypeCalls is
                ' re-selected so that its Checked event runs with the new sub-option already in
                ' place.
                IsBlocked = True
                OptCallsAll.IsChecked = True
                OptTypeCalls.IsChecked = False
                IsBlocked = False
                OptTypeCalls.IsChecked = True

            Case Is = 1427

                IsBlocked = True
                OptCallsSet.IsChecked = True
                OptTypeCalls.IsChecked = False
                IsBlocked = False
                OptTypeCalls.IsChecked = True

            Case Is = 1428

                IsBlocked = True
                OptCallsSelected.IsChecked = True
                OptTypeCalls.IsChecked = False
                IsBlocked = False
                OptTypeCalls.IsChecked = True

            Case Is = 1429

                ChkCalls1.IsChecked = True

            Case Is = 1430

                ChkCalls1.IsChecked = False

            Case Is = 1431

                ChkCalls2.IsChecked = True

            Case Is = 1432

                ChkCalls2.IsChecked = False

            Case Is = 1433

                ChkCalls3.IsChecked = True

            Case Is = 1434

                ChkCalls3.IsChecked = False

            Case Is = 1435

                ChkCalls4.IsChecked = True

            Case Is = 1436

                ChkCalls4.IsChecked = False

            Case Is = 1437

                ChkCalls7.IsChecked = True

            Case Is = 1438

                ChkCalls7.IsChecked = False

            Case Is = 1439

                ChkCalls8.IsChecked = True

            Case Is = 1440

                ChkCalls8.IsChecked = False

            Case Is = 1441

                If Not ChkIndent.IsChecked Then

                    ChkIndent.IsChecked = True

                End If

            Case Is = 1442

                If ChkIndent.IsChecked Then

                    ChkIndent.IsChecked = False

                End If

            Case Is = 1443

                Buttons(BtClear, New RoutedEventArgs())

            Case Is = 1444

                ImgClick(ImgSelect, New RoutedEventArgs())

            Case Is = 1445

                ' Follows the button's enabled state, so the command cannot run an update that the
                ' disabled button would not offer.
                If BtUpdate.IsEnabled Then

                    Buttons(BtUpdate, New RoutedEventArgs())

                End If

            Case Is = 1446

                Buttons(BtAddMod, New RoutedEventArgs())

            Case Is = 1447

                Buttons(BtDeleteMod, New RoutedEventArgs())

            Case Is = 1448

                Buttons(BtCloseMod, New RoutedEventArgs())

            Case Is = 1449

                If Not ChkAZ.IsChecked Then

                    ChkAZ.IsChecked = True

                End If

            Case Is = 1450

                If ChkAZ.IsChecked Then

                    ChkAZ.IsChecked = False

                End If

            Case Is = 1451

                ScrlTimer.Stop()

            Case Is = 1452, 1453, 1454
            Case Is = 1455

                ' The image goes to ImgClick as sender, matching a click on ImgDown; 1456 does the
                ' same for ImgUp.
                ImgClick(ImgDown, New RoutedEventArgs())

            Case Is = 1456

                ImgClick(ImgUp, New RoutedEventArgs())

            Case Is = 1457

                Buttons(BtPatter, New RoutedEventArgs())

            Case Is = 1458

                Buttons(BtModules, New RoutedEventArgs())

            Case Is = 1459
            Case Is = 1460

        End Select

    End Sub

End Class
