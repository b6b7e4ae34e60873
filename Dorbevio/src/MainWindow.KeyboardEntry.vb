' Turns keystrokes into calls on the main window. MainWindow_PreviewKeyDown receives each
' virtual-key code and sends it to one of four places: a grid-specific handler, a function or
' arrow-key command, the long-name box (ShowLongName), or the shortcut box (TxtKey). KeyChanged
' matches the typed text and stores the result in LbKeyCmd: the display name in Content, the
' numeric call code in Tag, and the match kind in Background and Focusable. KeyEnter reads that
' label back to stack the call, send it to chat, or both, and ClearKeyFields then resets it, so
' KeyChanged must fill LbKeyCmd before KeyEnter can act. The file also handles the action-list
' panel, the long/short entry toggle and the verify toggle.
Imports System.Net.Sockets
Imports System.Speech.Synthesis
Imports SharpGL
Imports SharpGL.SceneGraph
Imports Microsoft.Win32


Imports System.Printing
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading

Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "ACTIONS LIST (IN MAIN GRID)"

    Private Sub LstActs_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) _
    Handles LstActs.SelectionChanged

On Error Resume Next
        ' When the selection is cleared, SelectedIndex is -1 and no lookup is made.
        If LstActs.SelectedIndex < 0 Then Exit Sub
        ' Uses the selected item's ListItemID as the command code and beeps with VBeep(1) when
        ' SetActsFromCmd reports False.
        If SetActsFromCmd(CType(LstActs.Items(LstActs.SelectedIndex), MainModule.ListItem).ListItemID) = False Then VBeep(1)

    End Sub

    Private Sub BtCopyActList_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) _
    Handles BtCopyActList.Click

        Dim line As Integer, txt As String = ""

On Error Resume Next
        ' With an empty list this lookup fails, txt stays empty and the loop below does not run,
        ' so the clipboard receives an empty string.
        txt = CType(LstActs.Items(0), MainModule.ListItem).ListItemNme.ToString
        For line = 1 To LstActs.Items.Count - 1
            ' Joins every item's name with CRLF, one action per line, in list order.
            txt += vbCrLf & CType(LstActs.Items(line), MainModule.ListItem).ListItemNme.ToString
        Next
        Clipboard.SetText(txt)

        VBeep(4)

    End Sub

    Private Sub BtCloseActs_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) _
    Handles BtCloseActs.Click

On Error Resume Next
        GrdListActs.Visibility = Windows.Visibility.Hidden

    End Sub

#End Region

    Private Sub ChkLong_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) _
    Handles ChkLong.Checked

On Error Resume Next
        TxtKey.Visibility = Windows.Visibility.Hidden
        TxtLong.Visibility = Windows.Visibility.Visible
        TxtMatch.Visibility = Windows.Visibility.Visible
        ChkLong.ToolTip = "UNCHECK TO TYPE SHORTCUTS"
        ' Mode 1 also empties TxtLong and TxtMatch, so switching modes never carries a half-typed
        ' name or an old match into the other box.
        ClearKeyFields(1)
        TxtLong.Focus()

    End Sub

    Private Sub ChkLong_Unchecked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) _
    Handles ChkLong.Unchecked

On Error Resume Next
        TxtLong.Visibility = Windows.Visibility.Hidden
        TxtMatch.Visibility = Windows.Visibility.Hidden
        TxtKey.Visibility = Windows.Visibility.Visible
        ChkLong.ToolTip = "CHECK TO TYPE FULL NAMES"
        ' Clears both boxes as in ChkLong_Checked before focus returns to the shortcut box.
        ClearKeyFields(1)
        TxtKey.Focus()

    End Sub

    ''' <summary>
    ''' Builds TxtLong one virtual-key code at a time. After each accepted key it looks the text up
    ''' in LongList, and the first match fills TxtMatch and puts that call's short name into TxtKey.
    ''' KeyChanged then resolves TxtKey exactly as if the shortcut had been typed.
    ''' </summary>
    Private Sub ShowLongName(ByVal key As Integer)

        Dim i As Integer, inx As Integer
        Dim Foc As Boolean = False
        Dim ltext As String = ""

On Error Resume Next

        Select Case key

            Case 9, 127, 46
                ' ( TAB or DELETE OR ALTERNATE DELETE KEY )
                TxtLong.Text = ""
                TxtMatch.Text = ""

            Case 8
                ' ( Backspace OR DELETE KEY)
                If TxtLong.Text = "" Then Exit Sub
                ' Drops the last character and clears the match, which the lookup below refills
                ' from the shortened text.
                TxtLong.Text = Mid(TxtLong.Text, 1, Len(TxtLong.Text) - 1) : TxtMatch.Text = ""

            Case 13
                ' An empty Tag means no call is pending, so Enter only runs KeyEnter.
                If LbKeyCmd.Tag.ToString <> "" Then
                    'EXTENDED NAME COMPLETION
                    If CInt(LbKeyCmd.Tag.ToString) > 1099 And TxtMatch.Text <> "" And Len(TxtLong.Text) > Len(TxtMatch.Text) + 3 Then
                        ' Keeps the text after the matched name and one separator. Example:
                        ' TxtLong "abc xyz" (7 chars), TxtMatch "abc" (3): 7 > 3+3, so ltext =
                        ' Mid(..., 5) = "xyz". The first call is submitted, and "xyz" is then
                        ' looked up and submitted through Ext with Foc set.
                        ltext = Mid(TxtLong.Text, Len(TxtMatch.Text) + 2)
                        KeyEnter()
                        TxtLong.Text = ltext
                        Foc = True
                        GoTo Ext
                    Else
                        KeyEnter() 'KEY ENTER FOR CHATS AND WW
                        Exit Sub
                    End If
                Else
                    KeyEnter() 'KEY ENTER FOR CHATS AND WW
                    Exit Sub
                End If

            ' Letter codes arrive as uppercase virtual keys, and adding 32 stores them in
            ' lowercase.
            Case 65 To 90, 97 To 122
                ' A to Z or a to z
                If key < 97 Then key = key + 32
                TxtLong.Text = TxtLong.Text & Chr(key)

            Case 189
                ' dash
                TxtLong.Text = TxtLong.Text & "-"

            ' Refuses a leading space or two spaces in a row, so words are always separated by
            ' exactly one space.
            Case 32
                ' space
                If TxtLong.Text = "" Or Asc(Right(TxtLong.Text, 1)) = 32 Then Exit Sub
                TxtLong.Text = TxtLong.Text & " "

            Case 191
                ' slash
                If Len(TxtLong.Text) = 0 Or Not IsNumeric(Right(TxtLong.Text, 1)) Then Exit Sub
                TxtLong.Text = TxtLong.Text & "/"

            ' Only digits 1 to 8 are accepted, and only at the start, after a space or after a
            ' slash. Digits inside a word are ignored.
            Case 49 To 56
                ' number keys 1 to 8
                If TxtLong.Text = "" Or (Asc(Right(TxtLong.Text, 1)) = 32 Or Asc(Right(TxtLong.Text, 1)) = 47) Then
                    'FIRST NUMBER OR NUMBER AFTER SPACE OR AFTER SLASH
                    TxtLong.Text = TxtLong.Text & UCase(Chr(key))                 ' FRACTION CANDIDATE
                Else
                    Exit Sub
                End If

            Case Else
                'UNSUPPORTED KEY PRESSED
                Exit Sub

        End Select

        'FIND SHORTNAME

        ltext = TxtLong.Text
        If ltext = "" Then Exit Sub

        ' Skips the lookup while a word or fraction is still incomplete, and when the text exceeds
        ' the 50-character name field of LongList.
        If Right(ltext, 1) = " " Or Right(ltext, 1) = "/" Or Len(ltext) > 50 Then Exit Sub

        'TURN DIGITS INTO NUMBER WORDS

Ext:
        ' Also the jump target for the second half of an extended name, which arrives here already
        ' trimmed of the first call.
        ltext = ConvertText(ltext)

        For inx = 0 To LongList.Count - 1

            ' Compares case-insensitively against the first Len(Trim(ltext)) characters of each
            ' fixed-width record, so a prefix of a name is enough and the first record in list
            ' order wins.
            If UCase(Mid(LongList(inx), 1, Len(Trim(ltext)))) Like UCase(Trim(ltext)) Then
                TxtMatch.Text = LCase(Trim(Mid(LongList(inx), 1, 50)))
                ' Characters 51 to 54 of the record hold the CallArray index. Characters 1 to 50
                ' hold the name shown in TxtMatch.
                i = Mid(LongList(inx), 51, 4)
                TxtKey.Text = CallArray(i).ShortName
                KeyChanged()
                ' Foc is set only on the extended-name path, where the second call is submitted as
                ' soon as it is found.
                If Foc = True Then KeyEnter() ' EXTENDED NAME - SUBMIT KEYS
                Exit For
            End If

        Next inx

        TxtLong.Focus()

    End Sub

    ''' <summary>
    ''' Spells out digits so typed numbers compare against LongList names. A digit 1 to 8 followed
    ''' by "/" and another digit becomes a fraction word, and any other digit 1 to 8 becomes a
    ''' single word.
    ''' </summary>
    Private Function ConvertText(ByVal txt As String) As String

        Dim temp As String = "", ltr As Integer, inx As Integer

        'CONVERT DIGIT TO NUMBER WORD

On Error Resume Next
        inx = 1
        Do While inx <= Len(txt)
            ltr = Asc(Mid(txt, inx, 1))
            Select Case ltr
                Case 49 To 56
                    ' Example "3/4 x": the length 5 exceeds inx+1 = 2, character 2 is "/" and
                    ' character 3 is numeric. temp becomes "three quarters", then " " & Mid(txt,
                    ' 5) gives "three quarters x".
                    If Len(txt) > inx + 1 AndAlso (Asc(Mid(txt, inx + 1, 1)) = 47 And IsNumeric(Mid(txt, inx + 2, 1))) Then
                        ' A fraction missing from NumToWord's table, such as 5/8, maps to "" and
                        ' so drops out of the text.
                        temp = Mid(txt, 1, inx - 1) & NumToWord(Mid(txt, inx, 3))
                        If Len(txt) > inx + 2 Then temp = temp & " " & Mid(txt, inx + 4)
                        txt = temp : inx += 3
                    Else
                        ' Example "a 2": the digit at position 3 becomes "two", giving "a two".
                        ' The letters of the inserted word are skipped because only codes 49 to 56
                        ' are converted.
                        txt = Mid(txt, 1, inx - 1) & NumToWord(Mid(txt, inx, 1)) & Mid(txt, inx + 1)
                    End If
            End Select
            inx += 1
        Loop

        Return txt

    End Function

    ''' <summary>
    ''' Returns "" for any string not listed, so unknown digits or fractions disappear from the
    ''' converted text instead of raising an error.
    ''' </summary>
    Private Function NumToWord(ByVal n As String) As String
On Error Resume Next
        Select Case n
            Case "1" : Return "one"
            Case "2" : Return "two"
            Case "3" : Return "three"
            Case "4" : Return "four"
            Case "5" : Return "five"
            Case "6" : Return "six"
            Case "7" : Return "seven"
            Case "8" : Return "eight"
            Case "1/4" : Return "one quarter"
            Case "1/2" : Return "half"
            Case "3/4" : Return "three quarters"
            Case "1/1" : Return "full"
            Case Else : Return ""
        End Select

    End Function

#Region "KEYBOARD"

    Private Sub MainWindow_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) _
    Handles Me.PreviewKeyDown

        Dim KeyVal As Integer, SLink As Integer
        Dim ltext As String = ""

On Error Resume Next

        ' While CrtMode is 13 or the shadow grid covers the window, every key is ignored.
        If CrtMode = 13 Or GrdAllShadow.Visibility = Windows.Visibility.Visible Then Exit Sub

        KeyVal = KeyInterop.VirtualKeyFromKey(e.Key)

        If GrdInfo.Visibility = Windows.Visibility.Visible Then
            ' With the info grid open, the only key used is Enter, and only when BoxKey holds
            ' text. All other keys go no further.
            If KeyVal = 13 And Len(BoxKey.Text) > 0 Then BtInfOKClicked() : e.Handled = True
            Exit Sub
        Else
            ' Any other keystroke stops SpkTimer, cancelling pending speech of the last matched
            ' call.
            SpkTimer.Stop()
        End If

        If CrtMode = 11 Then
            ' These two lists take type-ahead search through AltKeyInput instead of call entry.
            AltKeyInput(KeyVal, "LstRevCalls")
            Exit Sub
        ElseIf GrdExplore.Visibility = Windows.Visibility.Visible Then
            AltKeyInput(KeyVal, "LstExploreCalls")
            Exit Sub
        End If

        If GrdAutoCall.Visibility = Windows.Visibility.Visible And GrdPref.Visibility = Windows.Visibility.Visible Then
            AutoShortEnter(KeyVal)
            Exit Sub
        End If

        If Admin = 1 Then LbTest.Content = CStr(KeyVal)
        ' In shortcut mode Space acts as Enter. In long-name mode it stays a space between words.
        If Not ChkLong.IsChecked And KeyVal = 32 Then KeyVal = 13

        If Chat > 0 Then
            Select Case KeyVal
                ' During chat, codes 111 to 123 are swallowed without action. Outside chat, F1 to
                ' F8 run commands and F9 to F12 end here with no effect.
                Case 111 To 123
                    Exit Sub
            End Select
        Else
            Select Case KeyVal
                Case 112 To 123 ' F1 TO F12
                    Select Case KeyVal
                        Case 112 ' F1
                            If GrdRoll.Visibility = Windows.Visibility.Visible Then
                                RollSet()
                            Else
                                ResetSquare()
                            End If
                        Case 113 ' F2
                            UndoCall()
                        Case 114 ' F3
                            AutoMode = 11 : AutoCall()
                        Case 115 ' F4
                            ModeSet("2CP")
                        Case 116 ' F5
                            ModeSet("Man")
                        Case 117 ' F6
                            ModeSet("Rev")
                        Case 118 ' F7
                            ModeSet("Com")
                        Case 119 ' F8
                            ModeSet("Asym")
                    End Select
                    Exit Sub
            End Select
        End If

        Select Case KeyVal

            Case 35 ' END key = STOP / RESTART
                RoutStop()

            Case 37 ' LEFT ARROW = TOP OF ROUTINE
                ' When Chat is 2 the arrow keys send a link code to the chat instead of moving the
                ' local routine.
                If Chat = 2 Then SLink = 1307 : GoTo ChatS
                RoutTop()

            Case 38 ' UP ARROW = BACK ONE STEP
                If Chat = 2 Then SLink = 1306 : GoTo ChatS
                RoutBack()

            Case 39 ' RIGHT ARROW = RUN
                If Chat = 2 Then SLink = 1304 : GoTo ChatS
                RoutRun()

            Case 40 ' DOWN ARROW = FORWARD ONE STEP
                If Chat = 2 Then SLink = 1312 : GoTo ChatS
                RoutFwd(0)

            Case 112  ' F1 =  CLOSE ALL SCREENS AND GO TO START
                If Chat > 0 Then If ChatResetQuest() = False Then Exit Sub
                ResetSquare()

            Case 27 ' ESCAPE - CLOSE TOP GRID
                CloseAll(0)

            Case 94, 96, 192 ' TILDE `~
                ' The Else belongs to the inner If, so with a voice loaded this toggles the pause
                ' state and otherwise does nothing.
                If VoiceLoaded = True Then If Pause = True Then ToWinVoice("pausefalse") Else ToWinVoice("pausetrue")

        End Select

        ' Every key that got this far, including arrows and Escape, also goes to ShowLongName in
        ' long mode, which ignores codes it does not list.
        If ChkLong.IsChecked = True Then ShowLongName(KeyVal) : Exit Sub

        Select Case KeyVal

            Case 13 ' ENTER
                KeyEnter()
                Exit Sub

            Case 9, 127, 46
                ' ( TAB or DELETE OR ALTERNATE DELETE KEY )
                TxtKey.Text = "" : ClearKeyFields(0)

            Case 8
                ' ( Backspace OR DELETE KEY)
                ltext = TxtKey.Text
                If TxtKey.Text = "" Then
                    ClearKeyFields(0)
                Else
                    TxtKey.Text = Mid(ltext, 1, Len(ltext) - 1)
                End If

            ' Code 35 also appears in this list, so after RoutStop the END key appends Chr(35) to
            ' TxtKey.
            Case 35, 48 To 57, 65 To 90, 97 To 122
                ' A to Z or a to z
                TxtKey.Text = TxtKey.Text & UCase(Chr(KeyVal))
                KeyChanged()

            Case Else
                'UNSUPPORTED KEY PRESSED

        End Select

        TxtKey.Focus()
        Exit Sub

ChatS:
        ' Format with "000" pads to at least three digits, so SLink 1307 gives "WW0001307", then
        ' the user name padded to 15 characters, then "XYZ".
        ChatSend("WW000" + Format(SLink, "000") + UserName.PadRight(15) + "XYZ")

    End Sub

    ''' <summary>
    ''' Submits whatever KeyChanged left in LbKeyCmd. Chat &lt; 2 adds the call to the local stack
    ''' and Chat &gt; 0 sends it, so Chat 1 does both and Chat 2 only sends.
    ''' </summary>
    Private Sub KeyEnter()

        Dim Concat As Boolean = False 'Flag set if we store 2 concatenated calls                                 
        Dim CallCode As Integer
        Dim CmdName As String = "", RtnPt As String = ""

On Error Resume Next

        ' This compares brush references, so the branch runs only when the label was given this
        ' same Brushes value. It always exits, whether or not a call was added.
        If LbKeyCmd.Background Is Brushes.LightSkyBlue Then
            'ADD A CALL TO AN ACTIVE ROUTINE
            RtnPt = LbKeyAct.Tag.ToString
            If Mid(RtnPt, 1, 1) = "%" Then
                ' RTNPT,1,1 = "%" - CALL IS IN AN ACTIVE ROUTINE
                ' CONSTRUCT NEW ROUTINE POINT, START WITH ROUTINE NO
                If ReadyToCall(1) = True Then
                    RtnPt = Mid(RtnPt, 2)
                    ' The Mid statement overwrites only the first character of the routine point
                    ' with SelArr+1.
                    Mid(RtnPt, 1, 1) = SelArr + 1
                    SetActsFromCode(RtnPt)
                    ActCode = GetActCode(SquForm)
                    CallCode = LbKeyCmd.Tag.ToString : CmdName = LbKeyCmd.Content.ToString
                    ' Codes 1196 and 1197 are stored as 1150 and 1160. The same mapping is
                    ' repeated for action-list matches below.
                    Select Case CallCode
                        Case 1196
                            CallCode = 1150
                        Case 1197
                            CallCode = 1160
                    End Select
                    If Chat < 2 Then AddToStack(CallCode, CmdName)
                    ' Example: code 1150 is sent as "CC1150000", the code times 1000 in seven
                    ' digits.
                    If Chat > 0 Then ChatSend("CC" + Format(CallCode * 1000, "0000000"))
                    ClearKeyFields(1)
                End If
            End If
            Exit Sub
        End If

        ' Focusable is True only for matches from the action list, whose Tag holds an unscaled
        ' action code. A Lavender background means ClearKeyFields left the label empty.
        If LbKeyCmd.Focusable = True Then
            'ADD A CALL TO THE LIST OR START A NEW ROUTINE
            If LbKeyCmd.Background IsNot Brushes.Lavender Then
                CallCode = LbKeyCmd.Tag.ToString
                Select Case CallCode
                    Case 1196
                        CallCode = 1150
                    Case 1197
                        CallCode = 1160
                End Select
                If ReadyToCall(0) Then
                    If Chat < 2 Then If SetActsFromCmd(CallCode) = False Then VBeep(1)
                    ' Action-list codes are scaled and tagged with 997. Example: 1197 maps to 1160
                    ' and is sent as "CC1160997".
                    If Chat > 0 Then ChatSend("CC" + Format(CallCode * 1000 + 997, "0000000"))
                    Concat = True
                Else
                    If MustVerify = 0 Then
                        'VERIFYING OFF - STORE AS CALLCODE + 997
                        If Chat < 2 Then AddToStack(CallCode * 1000 + 997, LbKeyCmd.Content.ToString)
                        If Chat > 0 Then ChatSend("CC" + Format(CallCode * 1000 + 997, "0000000"))
                        Concat = True
                    End If
                End If
            End If
        Else
            'ADD A CALL TO THE LIST
            If LbKeyCmd.Background IsNot Brushes.Lavender Then
                ' KeyList and ShortList matches already carry a scaled code in Tag, so it is
                ' stored and sent unchanged. Example: 42000 is sent as "CC0042000".
                CallCode = LbKeyCmd.Tag.ToString : CmdName = LbKeyCmd.Content.ToString
                If ReadyToCall(0) Then
                    If Chat < 2 Then AddToStack(CallCode, CmdName)
                    If Chat > 0 Then ChatSend("CC" + Format(CallCode, "0000000"))
                    Concat = True
                Else
                    If MustVerify = 0 Then
                        'VERIFYING OFF
                        If Chat < 2 Then AddToStack(CallCode, CmdName)
                        If Chat > 0 Then ChatSend("CC" + Format(CallCode, "0000000"))
                        Concat = True
                    End If
                End If
            End If
        End If

        'TXTKEY IS NOW AVAILABLE FOR A NEW COMMAND
        If Concat = True Then ClearKeyFields(1)

    End Sub

    ''' <summary>
    ''' Resets LbKeyCmd to the empty Lavender state that KeyEnter treats as "nothing to submit".
    ''' Mode 0 keeps TxtLong and TxtMatch, so a failed shortcut lookup does not erase a long name
    ''' being typed.
    ''' </summary>
    Private Sub ClearKeyFields(ByVal Mode As Integer)

        'MODE IS 0 IF THE CLEAR KEY (BACKSPACE OR DELETE) IS PRESSED, 1 OTHERWISE
On Error Resume Next

        ' Immune is raised while TxtKey.Text is cleared and restored to 0 afterwards.
        Immune = 1
        TxtKey.Background = Brushes.Lavender
        TxtKey.Text = ""
        TxtKey.Tag = ""
        LbKeyCmd.Background = Brushes.Lavender
        LbKeyCmd.Content = ""
        LbKeyCmd.Tag = ""
        LbKeyCmd.Focusable = False
        Immune = 0
        If Mode = 1 Then TxtLong.Text = "" : TxtMatch.Text = ""

    End Sub


    Private Sub TxtKey_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) _
    Handles TxtKey.KeyDown

On Error Resume Next

        ' Every key event that reaches the box is marked handled here. Its text is set only from
        ' MainWindow_PreviewKeyDown, VisibleKey and ShowLongName.
        e.Handled = True

    End Sub

    Private Sub VisibleKey(ByVal S As String)

        ' Runs the same lookup as typing the whole string at once.
        TxtKey.Text = S : KeyChanged()

    End Sub

    Private Sub KeyChanged()

        Dim C As Integer, I As Integer, InxI As Integer, InxS As Integer, LCmd As String = "", InxC As Integer
        Dim S As String, L As Integer

On Error Resume Next

        If Immune = True Then Exit Sub

        S = TxtKey.Text : L = Len(S)

        Select Case L

            Case 0

            Case Else

                ' Text under five characters, other than "AL", is first tried as a shortcut, but
                ' only when it has one or two characters or ends in X, L or 0.
                If L < 5 And S <> "AL" Then
                    If L < 3 Or Right(S, 1) = "X" Or Right(S, 1) = "L" Or Right(S, 1) = "0" Then 'CHECK FOR SHORTCUT
                        'IT'S A SHORTCUT
                        For InxI = 0 To LstActs.Items.Count - 1
                            ' Items whose ListItemID is 0 are blank rows. They are passed over and
                            ' the search continues with the next prefix match.
                            If Mid(LstActs.Items(InxI).ToString, 1, L) = S Then
                                C = CType(LstActs.Items(InxI), MainModule.ListItem).ListItemID
                                If C = 0 Then 'IT'S BLANK (ACTION_CODE = 0)
                                Else 'IT'S A LIVE ACTION CODE
                                    InxC = C
                                    If CPMode = True Then
                                        ' In CPMode the substitute string holds a four-character
                                        ' code followed by the name. A code of 0 leaves at once
                                        ' without clearing the fields.
                                        LCmd = CPSubstituteActID(C) : C = Mid(LCmd, 1, 4) 'OPTIONAL %%REG STORAGE
                                        If C = 0 Then Exit Sub 'FOR USER SUB ERROR
                                        LbKeyCmd.Content = UCase(Mid(LCmd, 5))
                                    Else
                                        LbKeyCmd.Content = UCase(CType(LstActs.Items(InxI), MainModule.ListItem).ListItemTag.ToString)
                                    End If
                                    LbKeyCmd.Tag = CStr(C)
                                    ' Focusable True marks the result as an action-list match,
                                    ' which KeyEnter scales by 1000 and tags with 997.
                                    LbKeyCmd.Background = GetColor(7) : LbKeyCmd.Focusable = True
                                    If ChkSpeakEnter.IsChecked = True Then
                                        ' Speech uses the original list ID, InxC, even when CPMode
                                        ' has substituted a different code.
                                        SpkTxt = CallArray(InxC).Spoken
                                        SpkTimer.Start()
                                    End If
                                    Exit Sub
                                End If

                            End If
                        Next
                    End If
                End If

                If ReadyToCall(0) = True Then 'LONG NAME

                    For InxI = 0 To KeyList.Count - 1

                        If Mid(KeyList(InxI), 1, L) = S Then 'FIRST SEE IF IT'S A COMPLETE NAME

                            ' Characters 83 to 90 of a KeyList record hold the scaled code.
                            ' Characters 13 to 32 hold the display name.
                            C = Mid(KeyList(InxI), 83, 8)
                            Select Case C
                                ' Example: 1150997 is above 1000000 and shows MistyRose; 985000
                                ' shows LightYellow. CallArray is indexed by C/1000, so 1150997
                                ' speaks entry 1150.
                                Case Is > 1000000
                                    LbKeyCmd.Background = Brushes.MistyRose
                                Case Is > 980000
                                    LbKeyCmd.Background = Brushes.LightYellow
                                Case Else
                                    LbKeyCmd.Background = Brushes.LightSteelBlue
                            End Select
                            LbKeyCmd.Content = Trim(Mid(KeyList(InxI), 13, 20))
                            LbKeyCmd.Tag = CStr(C) : LbKeyCmd.Focusable = False
                            If ChkSpeakEnter.IsChecked = True Then
                                SpkTxt = CallArray(Int(C / 1000)).Spoken
                                SpkTimer.Start()
                            End If
                            Exit For

                        End If
                    Next
                Else 'VERIFYING SO IT'S A SHORTCUT
                    If MustVerify = False Then
                        For InxS = 0 To ShortList.Count - 1
                            If Mid(ShortList(InxS), 1, L) = S Then
                                ' ShortList records carry the CallArray index from character 16
                                ' on. The tag scales it by 1000, so index 42 becomes 42000.
                                I = Mid(ShortList(InxS), 16)
                                If ChkSpeakEnter.IsChecked = True Then
                                    SpkTxt = CallArray(I).Spoken
                                    SpkTimer.Start()
                                End If
                                C = I * 1000
                                LbKeyCmd.Content = Trim(CallArray(I).FullName)
                                LbKeyCmd.Tag = CStr(C)
                                LbKeyCmd.Background = Brushes.LightYellow : LbKeyCmd.Focusable = False
                                Exit For
                            End If
                        Next
                    End If

                End If

                ' C stays 0 when the text is empty or matches nothing, and execution falls through
                ' to the clear below.
                If C > 0 Then Exit Sub 'FOUND A MATCH
        End Select

        ClearKeyFields(0)

    End Sub

#End Region

    Private Sub LbVerify_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) _
    Handles LbVerify.MouseDown

On Error Resume Next

        ' The toggle does nothing during chat. Turning verification on needs no confirmation,
        ' while turning it off asks first.
        If Chat = 0 Then

            If LbVerify.Content.ToString = "" Then
                LbVerify.Background = Brushes.LightBlue : LbStack.BorderBrush = Brushes.DarkGray
                LbVerify.Content = "V" : LbVerify.ToolTip = "VERIFYING" : MustVerify = 1
            Else
                Msg = "Changing this setting allows you to enter more than one new call at a time, "
                Msg += "but the sequence of calls will not be verified."

                CallMessage(1, 3, 2, "", "Verify Calls")
                ' When CallMessage leaves MsgCode at 1, the setting stays as it was.
                If MsgCode = 1 Then Exit Sub

                LbVerify.Background = GetColor(6) : LbStack.BorderBrush = GetColor(6)
                LbVerify.Content = "" : LbVerify.ToolTip = "NOT VERIFYING" : MustVerify = 0
            End If

        End If

    End Sub

    ''' <summary>
    ''' Type-ahead search in the list named by sel, using TxtKey as the search buffer. Backspace
    ''' empties the buffer, and a key that matches nothing clears it so the next key starts a new
    ''' search.
    ''' </summary>
    Private Sub AltKeyInput(ByVal key As Integer, ByVal sel As String)

On Error Resume Next

        Dim LstKry As ListBox = CType(GrdMain.FindName(sel), ListBox)
        Dim J As Integer
        Dim KLen As Integer, KInx As Integer

        Select Case key
            Case 8 ' Backspace
                TxtKey.Text = ""

            Case 47 To 57, 65 To 90, 97 To 122
                ' call letters and numbers
                TxtKey.Text = TxtKey.Text & UCase(Chr(key))
                KLen = Len(TxtKey.Text)
                ' The search starts at index 1, so item 0 is never matched, and the comparison is
                ' case-insensitive.
                For KInx = 1 To LstKry.Items.Count - 1
                    If UCase(Mid(CType(LstKry.Items(KInx), MainModule.ListItem).ListItemNme, 1, KLen)) = UCase(TxtKey.Text) Then
                        ' Scrolls to six rows past the match so rows below it come into view as
                        ' well. Example: a match at 10 in a 30-item list scrolls to 16. Near the
                        ' end of the list it scrolls to the match itself.
                        J = KInx + 6
                        If J > LstKry.Items.Count - 1 Then J = KInx
                        LstKry.ScrollIntoView(LstKry.Items(J)) : Exit Sub
                    End If
                Next
                TxtKey.Text = ""
        End Select

    End Sub

End Class
