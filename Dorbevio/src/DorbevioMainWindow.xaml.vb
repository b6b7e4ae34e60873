Imports SharpGL
Imports System.Net
Imports System.Security.Cryptography
Imports System.Reflection
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Effects
Imports System.Speech.Synthesis

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Handles the text commands of a remote session: ChatExecuteAsHost runs on each client message
    ''' and ChatExecuteAsClient on each host message. Both choose by the first two characters and
    ''' read fixed-width fields by position. Routine and formation payloads end in a three-character
    ''' trailer such as XYZ, which the handlers cut off. ChatSyncToClient, ChatActClick and
    ''' ChatResetQuest build outgoing messages in these layouts, and ClientPermission gates client
    ''' commands by the Permission level. The remaining handlers configure, start and pause the auto
    ''' caller, whose state is held in the Image9 tag.
    ''' </summary>
    Public Sub ChatExecuteAsHost(ByVal txt As String)
        Dim Cmd, t As String, Nm As String = "", ln, TxLn As Integer, Cod As String = "", PreviewItem As ListItem
        Dim HostDate, ClientDate As Date

        ' On Error Resume Next makes every failing step, such as a CInt on a short or malformed
        ' field, fall through to the next statement rather than abort the command.
        Cmd = Mid(txt, 1, 2) : t = "" : On Error Resume Next : LastReceived = txt
        Select Case Cmd

            Case "NN"                                            'NEW CLIENT CALLING
                ' An NN message carries the client version date in characters 6-15, its
                ' call-settings code in 16-18 and its name in 19-33.
                Nm = Trim(Mid(txt, 19, 15)) & " joined as a Client."
                ' Only when the date strings differ are both parsed as dates, so two spellings of
                ' the same date still pass.
                If Mid(txt, 6, 10) <> VerDate Then
                    ClientDate = CDate(Mid(txt, 6, 10)) : HostDate = CDate(VerDate)
                    If HostDate <> ClientDate Then
                        Msg = Nm & vbNewLine & vbNewLine & "Your Dorbevio version is " & VerDate & ". The Client version is " & Mid(txt, 6, 10) & "."
                        Msg &= " To ensure compatibility, all participants should update to the latest version and reconnect."
                        CallMessage(3, 2, 2, "Version Conflict", "")
                        Exit Sub
                    End If
                End If
                ' The settings code is 100 for Smart Calls plus CallGroups flags weighted 1, 2, 4
                ' and 8 for characters 1-4 and 64 for character 7. With Smart on, CallGroups
                ' 1100001 gives 100 + 1 + 2 + 64 = 167, which must equal the client's three
                ' digits.
                If ChkSmart.IsChecked = True Then TxLn = 100
                TxLn += CInt(Mid(CallGroups, 1, 1)) + CInt(Mid(CallGroups, 2, 1)) * 2 + CInt(Mid(CallGroups, 3, 1)) * 4 + CInt(Mid(CallGroups, 4, 1)) * 8 + CInt(Mid(CallGroups, 7, 1)) * 64
                If CInt(Mid(txt, 16, 3)) <> TxLn Then
                    Msg = Nm & vbNewLine & vbNewLine & "The call settings of this client do not match yours. Instruct all participants to use the same selection of MS/PLUS/A/EXTRA calls and an identical setting for Smart Calls."
                    CallMessage(3, 2, 2, "Call Program Conflict", "")
                    Exit Sub
                End If
                Msg = Nm & vbNewLine & vbNewLine & "Reset the Square or click 'Sync' to synchronize all Clients with your current routine."
                CallMessage(1, 2, 2, "Client Joined", "")

            ' Passing -2 syncs from the routine entry that is selected now.
            Case "SS"                                             'CLIENT REQUESTS SYNC
                Msg = Trim(Mid(txt, 3, 15)) & " requests synchronization." & vbNewLine & vbNewLine & "Reset the Square or click 'Sync' to set all Clients to your current routine."
                CallMessage(1, 2, 2, "Sync Requested", "")
                ChatSyncToClient(-2, "S")

            Case "QQ"                                            'CLIENT HAS LEFT
                Msg = Trim(Mid(txt, 3, 15)) & " has quit the remote session."
                CallMessage(1, 2, 2, "Client Quit", "")

            Case "WW"                                          'VOICE-CALL BUTTON CLICKED
                ' Characters 6-9 hold a call code that indexes CallArray, 10-24 hold the sender,
                ' and 3-5 hold a routine-list index; a refusal drops the whole command.
                If ClientPermission("Command from " & Trim(Mid(txt, 10, 15)) & vbNewLine & vbNewLine & UCase(CallArray(CInt(Mid(txt, 6, 4))).Spoken)) = False Then Exit Sub
                UserName = Trim(Mid(txt, 10, 15))

                Select Case Mid(txt, 6, 4)

                    Case "1308"                               'STOP BUTTON
                        RoutStop()
                    Case "1325"                               'REWIND
                        RndState(True)
                    Case "1326"                               'EDIT
                        RndState(0)
                    Case "1327"                               'SHOW FORMATION
                        ' The payload from character 25 loses its last three characters, the
                        ' trailer, before it is shown.
                        Cod = Mid(txt, 25) : Cod = Mid(Cod, 1, Len(Cod) - 3) : ShowMemFormation(Cod)
                    Case "1328"                               'SHOW CRAMS
                        If LbCrams.Content.ToString <> "" Then ShowCrams(True)

                    Case Else
                        ' Other call codes run only when the message's list index is 000 or
                        ' matches ChatGetLInd.
                        If Mid(txt, 3, 3) <> "000" And Mid(txt, 3, 3) <> ChatGetLInd Then Exit Sub
                        Cod = Mid(txt, 6, 4) : UserName = Trim(Mid(txt, 10, 15))
                        t = "Command from " & Trim(Mid(txt, 10, 15)) & vbNewLine & UCase(CallArray(CInt(Mid(txt, 6, 4))).Spoken)
                        VoiceCmdReceived(CInt(Cod), "")

                End Select : UserName = "HOST"

            Case "II"                              'SELECT FORMATION
                ' And does not short-circuit, so ClientPermission always runs, but it only prompts
                ' at Permission 2. At 0, 1 or 3 the condition is False and the change goes through
                ' without a prompt.
                If Permission = 2 And ClientPermission("Command from " & Trim(Mid(txt, 7, 15)) & vbNewLine & "Select Formation") = False Then Exit Sub
                t = Trim(Mid(txt, 7, 15)) & vbNewLine & "selected Formation"
                ' Character 3 picks the list, G for formation groups or F for formations, and
                ' characters 4-6 give its index.
                Select Case Mid(txt, 3, 1)
                    Case "G" : ComFGroups.SelectedIndex = CInt(Mid(txt, 4, 3))
                    Case "F" : ComForms.SelectedIndex = CInt(Mid(txt, 4, 3))
                End Select

            Case "FF"                              'CHANGE FASR
                ' Character 3 and the digit in character 4 pass straight to FasrClick; the
                ' sender's name starts at character 5.
                If Permission = 2 And ClientPermission("Command from " & Trim(Mid(txt, 5, 15)) & vbNewLine & "Change FASR") = False Then Exit Sub
                FasrClick(Mid(txt, 3, 1), CInt(Mid(txt, 4, 1)), True)

            Case "LL"                                                'LOAD ROUTINE
                ' In an LL message, character 3 is the action, 4-18 the sender, 19-21 a list
                ' index, and from 22 the routine code runs up to the three-character trailer.
                Select Case Mid(txt, 3, 1)
                    Case "L" : Nm = "Load Routine"
                    Case "R" : Nm = "Restore Routine"
                    Case "A" : Nm = "Append Module"
                    Case "I" : Nm = "Insert Module"
                End Select

                ' P has no label, so its prompt shows only the sender.
                If ClientPermission("Command from " & Trim(Mid(txt, 4, 15)) & vbNewLine & vbNewLine & Nm) = False Then Exit Sub
                UserName = Trim(Mid(txt, 4, 15))
                Select Case Mid(txt, 3, 1)
                    Case "P"
                        ' P answers with the host's own list index: LLP, the padded name,
                        ' ChatGetLInd and the trailer.
                        ChatSend("LLP" & UserName.PadRight(15) & ChatGetLInd & "XYZ")
                    Case "L"
                        ' The routine code reaches LoadRoutine through Msg. ChatBlock stays set
                        ' while ShowInMain runs, and the loaded routine is then broadcast as an L
                        ' sync.
                        Cod = Mid(txt, 22) : Cod = Mid(Cod, 1, Len(Cod) - 3) : Msg = Cod : Routines.LoadRoutine(0, True)
                        ChatBlock = True : Routines.ShowInMain(0, True) : ChatBlock = 0 : ChatSyncToClient(LstRoutine.SelectedIndex, "L")
                    Case "R"
                        RoutRestore() : ChatSyncToClient(LstRoutine.SelectedIndex, "R")
                    Case "A", "I"
                        ' An extra M closes the last module, so M12M34 becomes M12M34M and the
                        ' loop lists 12 and 34 as preview items, each being the text between one M
                        ' and the next. TxLn is reused here as the inner index.
                        Cod = Mid(txt, 22) : Cod = Mid(Cod, 1, Len(Cod) - 3) & "M"
                        LstModPreview.Items.Clear()
                        For ln = 1 To Len(Cod) - 1
                            If Mid(Cod, ln, 1) = "M" Then
                                For TxLn = ln + 1 To Len(Cod)
                                    If Mid(Cod, TxLn, 1) = "M" Then PreviewItem = New ListItem(0, Mid(Cod, ln + 1, TxLn - ln - 1), "") : LstModPreview.Items.Add(PreviewItem) : Exit For
                                Next
                            End If
                        Next
                        ' Characters 19-21 go into GrdModules.Tag before AppMod, which gets 1 to
                        ' append and 2 to insert.
                        GrdModules.Tag = Mid(txt, 19, 3) : If Mid(txt, 3, 1) = "A" Then AppMod(1) Else AppMod(2)
                End Select : UserName = "HOST"

            Case "RR"                                            'CLICK ROUTINE LIST
                If ClientPermission("Command from " & Trim(Mid(txt, 6, 15)) & vbNewLine & "Click Routine List") = False Then Exit Sub
                UserName = Trim(Mid(txt, 6, 15))
                ' Characters 3-5 give the index to select and 6-20 give the sender.
                LstRoutine.SelectedIndex = CInt(Mid(txt, 3, 3)) : UserName = "HOST"
        End Select

        ' Any command that set t shows it in the chat banner.
        If t <> "" Then ChatTxt.Text = t : ChatTxt.Background = GetColor(19) : ChatShow = 7 : ChatTxt.Visibility = Visibility.Visible
    End Sub

    Public Sub ChatExecuteAsClient(ByVal txt As String)
        Dim Cmd, t As String, ln As Integer, Cod As String = "", RoutineStr As String

        Cmd = Mid(txt, 1, 2) : t = "" : On Error Resume Next : LastReceived = txt
        ' The last three characters are checked first. A digit followed by YZ carries the host's
        ' Permission level, and a change sets the matching radio option; XYZ, whose first
        ' character is not a digit, changes nothing.
        Cod = Mid(txt, Len(txt) - 2, 3)
        If Mid(Cod, 2, 2) = "YZ" And IsNumeric(Mid(Cod, 1, 1)) Then
            ln = CInt(Mid(Cod, 1, 1))
            If ln <> Permission Then
                t = "Host changed Permissions"
                Select Case ln
                    Case 0 : OptChatNone.IsChecked = True
                    Case 1 : OptChatCalls.IsChecked = True
                    Case 2 : OptChatConfirm.IsChecked = True
                    Case 3 : OptChatFull.IsChecked = True
                End Select
            End If
        End If

        Select Case Cmd

            ' PP needs no action here but still goes through the trailer check above.
            Case "PP"

            Case "FF"            'CHANGE FASR
                t = Trim(Mid(txt, 5, 15)) & vbNewLine & "has set FASR"
                FasrClick(Mid(txt, 3, 1), CInt(Mid(txt, 4, 1)), True)

            Case "RR"
                t = Trim(Mid(txt, 6, 15)) & vbNewLine & "clicked Routine List"
                LstRoutine.SelectedIndex = CInt(Mid(txt, 3, 3))

            Case "WW"            'VOICE-CALL BUTTON CLICKED
                t = "Command from " & Trim(Mid(txt, 10, 15)) & vbNewLine & UCase(CallArray(CInt(Mid(txt, 6, 4))).Spoken)
                ' Clients pass the call code to VoiceButtons, while the host uses
                ' VoiceCmdReceived.
                VoiceButtons(CInt(Mid(txt, 6, 4)))

            Case "LL"            'LOAD ROUTINE
                Select Case Mid(txt, 3, 1)
                    Case "S" : t = "synchronized Routine"
                    Case "L" : t = "loaded Routine"
                    Case "R" : t = "restored Routine"
                    Case "P" : t = "stopped Routine"
                    Case "M" : t = "added/inserted Module"
                End Select : t = Trim(Mid(txt, 4, 15)) & vbNewLine & t
                ' P only moves the selection to the index in characters 19-21. Every other action
                ' reloads the routine from character 22, the same way the host does, and then
                ' selects that index.
                If Mid(txt, 3, 1) = "P" Then
                    LstRoutine.SelectedIndex = CInt(Mid(txt, 19, 3))
                Else
                    RoutineStr = Mid(txt, 22) : RoutineStr = Mid(RoutineStr, 1, Len(RoutineStr) - 3) : Msg = RoutineStr : Routines.LoadRoutine(0, True)
                    ChatBlock = True : Routines.ShowInMain(0, True) : ChatBlock = 0 : LstRoutine.SelectedIndex = CInt(Mid(txt, 19, 3))
                End If

            Case "XX"              'HOST HAS ENDED THE SESSION
                Msg = Trim(Mid(txt, 3, 15)) & " has ended the remote session as Host."
                CallMessage(1, 2, 2, "Session Ended", "")

            Case "II"            'SELECT FORMATION
                t = Trim(Mid(txt, 12, 15)) & vbNewLine & "selected new Formation"
                ' This layout matches ChatSyncToClient: 3-5 hold the formation, 6-11 hold six
                ' single-digit arrangement values and 12-26 hold the sender. Immune is set only
                ' around SelectForm.
                SquForm = CInt(Mid(txt, 3, 3)) : Immune = True : SelectForm(SquForm) : Immune = False
                ReviseArr(SquForm, True)
                ' All six digits zero means the normal arrangement and a FASR reset. Otherwise
                ' each digit sets one value in the order SelArr, RotB, RotG, BPlace, GPlace,
                ' Flipped.
                If CInt(Mid(txt, 6, 6)) = 0 Then SelArr = NormArr : ResetFasr() Else SelArr = CInt(Mid(txt, 6, 1)) : RotB = CInt(Mid(txt, 7, 1)) : RotG = CInt(Mid(txt, 8, 1)) : BPlace = CInt(Mid(txt, 9, 1)) : GPlace = CInt(Mid(txt, 10, 1)) : Flipped = CInt(Mid(txt, 11, 1)) : SetFasrLabs("")
                ShowState(0, 0) : ListCalls(-1) : CheckOuts(SquForm)

        End Select

        If t <> "" Then ChatTxt.Text = t : ChatTxt.Background = GetColor(19) : ChatShow = 7 : ChatTxt.Visibility = Visibility.Visible
    End Sub

    Private Function ClientPermission(ByVal nme As String) As Boolean
        On Error Resume Next
        ' Permission 0 and 1 refuse, 2 asks the host and treats MsgCode 3 as a refusal, and 3
        ' allows; any other value returns False.
        Select Case Permission
            Case 0, 1 : Return False
            Case 2 : Msg = nme & vbNewLine & vbNewLine & "Confirm?" : CallMessage(2, 12, 4, "Client Permission", "") : If MsgCode = 3 Then Return False Else Return True
            Case 3 : Return True
        End Select
    End Function

    Public Sub ChatSyncToClient(ByVal LInd As Integer, ByVal action As String)
        Dim state As String, code As String, Ln As Integer
        On Error Resume Next
        ' -2 means the current selection; -1 finishes the routine first and selects the entry two
        ' before the end.
        If LInd = -2 Then LInd = LstRoutine.SelectedIndex
        If LInd = -1 Then RoutFinish() : LInd = LstRoutine.Items.Count - 2 : LstRoutine.SelectedIndex = LInd
        ' Entries 1 to Count-3 are sent, each prefixed with M, so the first entry and the last two
        ' are skipped. With action S, name HOST and index 4, the message begins LLSHOST followed
        ' by eleven spaces and 004.
        state = "LL" & action & UserName.PadRight(15) & Format$(LInd, "000") : code = "" : For Ln = 1 To LstRoutine.Items.Count - 3 : code &= "M" & CType(LstRoutine.Items(Ln), ListItem).ListItemTag : Next
        ' When the first sent entry's tag starts with 000, a formation message goes instead: II,
        ' the formation as three digits, the six arrangement digits, the padded name and XYZ. The
        ' client's II case reads these back by position.
        If Mid(code, 2, 3) = "000" Then state = "II" & Format$(SquForm, "000") & CStr(SelArr) & CStr(RotB) & CStr(RotG) & CStr(BPlace) & CStr(GPlace) & CStr(Flipped) & UserName.PadRight(15) & "XYZ" Else state &= code & "XYZ"
        ChatSend(state)
    End Sub

    Private Sub ChatActClick(ByVal id As Integer)
        Dim Tmp(17) As Integer, Ln As Integer, Code As String = "", Tst As String = ""
        ' The local call selection, CrtActName and ActCol(0-17), is saved before ActClick and
        ' restored after it, so only GetActCode's result leaves the method: AA, the code, then the
        ' id as two digits.
        On Error Resume Next : Tst = CrtActName : For Ln = 0 To 17 : Tmp(Ln) = ActCol(Ln) : Next : ActClick(id, 3) : Code = GetActCode(SquForm) : CrtActName = Tst : For Ln = 0 To 17 : ActCol(Ln) = Tmp(Ln) : Next : ChatSend("AA" & Code & Format$(id, "00"))
    End Sub

    Public Function ChatResetQuest() As Boolean
        On Error Resume Next
        ' Chat 1 asks for confirmation, and a refusal posts command=XYZ to ClientToHost and
        ' returns False. Agreeing, or Chat 2, sends WW with list index 000 and code 1302, whose
        ' 000 index passes the host's index check. Only the confirmed case returns True, and any
        ' other Chat value returns False.
        Select Case Chat
            Case 1
                Msg = "This action will reset the Square for all Clients." & vbNewLine & vbNewLine & "Continue?"
                CallMessage(2, 12, 4, "Host Reset", "")
                If MsgCode = 3 Then ChatNet2.UploadString(ClientToHost, "command=XYZ") : Return False Else LastSent = "" : ChatSend("WW0001302" & UserName.PadRight(15) & "XYZ") : LastSent = "" : Return True
            Case 2
                ChatSend("WW0001302" & UserName.PadRight(15) & "XYZ") : Return False
        End Select
    End Function

    Private Sub BtAutoClose_Click(sender As Object, e As RoutedEventArgs) Handles BtAutoClose.Click
        ' Clears CTArr, MvInOut and CallTimeFlag before SetAutoLabs(7).
        On Error Resume Next : CTArr = 0 : MvInOut = 0 : CallTimeFlag = 0 : SetAutoLabs(7)
    End Sub

    Private Sub BtOutCalls_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles BtOutCalls.Click
        On Error Resume Next
        If IsNotLicensed() = True Then Exit Sub
        ' Only formations whose group is above 5 start the out-calls mode; others beep. A visible
        ' auto-call panel that is paused resumes through AutoStopStart, and otherwise AutoCall
        ' runs at once.
        If (GetFGroup(SquForm, False)) > 5 Then
            AutoMode = 4 : ModAllowed = False : Autos = 0 : AutoRemLab.Content = Str(Autos)
            If GrdAutoCall.IsVisible = True And Image9.Tag.ToString = "0" Then AutoStopStart() Else AutoCall()
        Else
            VBeep(5)
        End If
    End Sub

    Private Sub AutoOptOnly_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles AutoOptOnly.Checked
        AutoModEnable(True)
    End Sub

    Private Sub AutoOptSel_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles AutoOptSel.Checked
        AutoModEnable(True)
    End Sub

    Private Sub AutoOptNo_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles AutoOptNo.Checked
        AutoModEnable(False)
    End Sub

    Private Sub AutoModEnable(ByVal Mode As Boolean)
        ' Only and Sel enable the four module controls, and No disables them.
        AutoModOp.IsEnabled = Mode : AutoModUp.IsEnabled = Mode : AutoModGo.IsEnabled = Mode : AutoModOut.IsEnabled = Mode
    End Sub

    Private Sub Image9_MouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles Image9.MouseDown
        AutoStopStart()
    End Sub

    Private Sub AutoStopStart()
        On Error Resume Next
        ' Image9.Tag toggles between 0, paused, and 1, running. Resuming calls GetShadows(AM) and
        ' AutoCall only when AutoMode is above 0; pausing calls GetShadows with an empty string.
        Select Case Image9.Tag.ToString
            Case "0"
                Image9.Tag = "1" : Image9.Source = ImgRunning.Source : Image9.ToolTip = "CLICK TO PAUSE AUTO CALLER" : If AutoMode > 0 Then GetShadows("AM") : AutoCall()
            Case "1"
                Image9.Tag = "0" : Image9.Source = ImgPaused.Source : Image9.ToolTip = "CLICK TO RESUME AUTO CALLER" : GetShadows("")
        End Select
    End Sub

End Class
