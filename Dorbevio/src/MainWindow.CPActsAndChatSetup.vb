' Handles the CAP act buttons and the Dorbevio.Net chat session for MainWindow. The act code keeps
' ActCol in step with commands, incoming call codes and clicks. ActCol holds one state per button:
' 0 for a blank button, otherwise 1 or 2. The chat code connects as host or client through
' ChatConfig, which builds two relay URLs from a code, runs a post-and-read-back handshake and
' then starts ChatTimer, while ChatConfig(0) tears everything down and is called before each
' connect and on every handshake failure. Chat holds the role (0 none, 1 host, 2 client), and
' outgoing frames are a two-letter type, the user name padded to 15 characters and "XYZ".
Imports System.Collections.Generic
Imports System.Net
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Speech
Imports System.Speech.Synthesis
Imports Microsoft.Win32
Imports System.Diagnostics
Imports System.ComponentModel.Design
Imports System.Windows.Threading
Imports System.Data.OleDb

Partial Public Class MainWindow
    Inherits System.Windows.Window

    'Dorbevio.Net Class Module

    'Cap application

    Private Sub BtCPManual_Click(sender As Object, e As RoutedEventArgs) Handles BtCPManual.Click
        'show manual form list
        On Error Resume Next
        ' Switches the window to the manual form list mode.
        ModeSet("Man")
    End Sub

    ''' <summary>
    ''' Maps a command ID to an act button using digits of the ID, since Mid treats the number as
    ''' text: 1150 gives its third digit, 5, and 1115 gives its fourth digit, 5, plus 6, which is
    ''' 11. It returns True only when the mapped button is not blank and has been handed to
    ''' ActClick, so unmapped IDs and blank buttons return False.
    ''' </summary>
    Private Function CPSetActsFromCmd(ByVal CmdID As Integer) As Boolean
        Dim AInd As Integer = -1
        'set CAP Act from commmand
        On Error Resume Next
        Select Case CmdID
            Case 1100, 1110, 1130
                AInd = 1
            Case 1191
                ' 1191 also marks button 1 as 2 alongside button 13.
                ActCol(1) = 2
                AInd = 13
            Case 1150, 1160
                AInd = CInt(Mid(CmdID, 3, 1))
            Case 1101, 1102
                AInd = CInt(Mid(CmdID, 4, 1)) + 6
            Case 1115, 1116
                AInd = CInt(Mid(CmdID, 4, 1)) + 6
            Case 1193 : AInd = 15
            Case 1194 : AInd = 16
        End Select
        If AInd > -1 Then
            If ActCol(AInd) <> 0 Then
                ' The button is put back to 1 before ActClick works on it.
                ActCol(AInd) = 1
                ActClick(AInd, 1)
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Rebuilds ActCol from a call code whose first character is skipped, so "A310" gives 310 and
    ''' selects button 7. Codes in the 100 and 300 series map to the same buttons, and code 0 maps
    ''' to button 1.
    ''' </summary>
    Sub CPSetActsFromCode(ByVal ActStr As String)
        'set CAP Acts from callcode (from Send_us command)
        On Error Resume Next
        ' Every non-blank button goes back to 1, so only the mapped button ends at 2.
        For C As Integer = 1 To 17
            If ActCol(C) <> 0 Then ActCol(C) = 1
        Next
        ' Buttons 11 and 12 are forced to 1 even if they were blank, so codes 150/350 and 160/360
        ' can always select them.
        ActCol(11) = 1
        ActCol(12) = 1

        Dim AInd As Integer = -1
        Select Case CInt(Mid(ActStr, 2))
            Case 0, 100, 300
                AInd = 1
            Case 101, 301
                ActCol(1) = 2
                AInd = 13
            Case 500 : AInd = 5
            Case 600 : AInd = 6
            Case 110, 310 : AInd = 7
            Case 120, 320 : AInd = 8
            Case 130, 330 : AInd = 15
            Case 140, 340 : AInd = 16
            Case 150, 350 : AInd = 11
            Case 160, 360 : AInd = 12
        End Select

        If AInd > -1 Then
            ' A blank target button is left untouched.
            If ActCol(AInd) <> 0 Then ActCol(AInd) = 2
        End If

        ' The labels and marks are refreshed only after ActCol is final.
        ActChanged = True
        SyncALabs()
        SetActMark(0)
    End Sub

    ''' <summary>
    ''' Reads the same code groups as CPSetActsFromCode, but skips two leading characters and
    ''' compares text. For example, "xx320" gives "Outfacers", while a short or unknown code gives
    ''' "".
    ''' </summary>
    Private Function CPGetSpeakFromActs(ByVal acts As String) As String
        'transmit speaker value from  acts code 
        On Error Resume Next
        Select Case Mid(acts, 3)
            Case "000", "100", "300" : Return "All"
            Case "500" : Return "Centers"
            Case "600" : Return "Ends"
            Case "110", "310" : Return "Infacers"
            Case "120", "320" : Return "Outfacers"
            Case "130", "330" : Return "Those Who Can"
            Case "140", "340" : Return "Any Hand"
            Case "150", "350" : Return "Boys"
            Case "160", "360" : Return "Girls"
            Case "101", "301" : Return "As Couples"
            Case Else : Return ""
        End Select
    End Function

    ''' <summary>
    ''' Handles a click on button ix. Button 17 toggles on its own, and any other click puts all
    ''' buttons back to 1, sets a default selection (button 1 for the SquForm values listed below,
    ''' otherwise button 3 unless 5 or 6 was clicked) and then selects the clicked button. Errors,
    ''' such as a click on a disabled command, resume at the next statement.
    ''' </summary>
    Private Sub CPActClick(ByVal ix As Integer, ByVal Mode As Integer)
        'set Act option buttons on a click at a location (ix)
        Dim AInd As Integer

        On Error GoTo ErrorHandler   'an act click on a disabled command returns

        Select Case ix
            ' Buttons 11 and 12 are un-blanked first so the blank test below cannot reject them,
            ' but a 2 is kept so a second click can still deselect them.
            Case 11, 12
                If ActCol(ix) <> 2 Then ActCol(ix) = 1

        End Select

        ' Index 20 bypasses the blank-button test.
        If ix <> 20 Then
            If ActCol(ix) = 0 Then Exit Sub    'blank button
        End If

        If ix = 17 Then 'toggle only
            If ActCol(17) = 1 Then ActCol(17) = 2 Else ActCol(17) = 1
            Return
        End If

        ActCol(17) = 1

        ' AInd records whether ix was already 2 before the reset, which lets a second click on
        ' buttons 7 to 14 deselect them.
        For C As Integer = 0 To 16
            If ActCol(C) = 2 And C = ix Then
                AInd = ix
            End If

            If ActCol(C) <> 0 Then ActCol(C) = 1

        Next

        Select Case SquForm
            Case 2, 4, 208, 226, 227
                ActCol(1) = 2
            Case Else

                ' Outside the listed formations, 5 and 6 replace the default, so the method exits
                ' with only the clicked button at 2.
                Select Case ix
                    Case 5, 6
                        ActCol(ix) = 2
                        Exit Sub
                End Select

                ActCol(3) = 2

        End Select

        'REST OF SELECTIONS---------------------------------------------------------
        Select Case ix
            ' The loop above has already set 15 and 16 to 1, so this always leaves the clicked one
            ' at 2.
            Case 15, 16
                If ActCol(ix) = 1 Then ActCol(ix) = 2 Else ActCol(ix) = 1
            Case 7 To 14

                ' For example, if ActCol(8) was 2 and 8 is clicked, AInd is 8, all buttons reset,
                ' the default is set and the method exits here with button 8 left at 1.
                Select Case ix
                    Case AInd
                        Exit Sub
                End Select

                ActCol(ix) = 2

        End Select

        Exit Sub

ErrorHandler:
        Resume Next
    End Sub

    ''' <summary>
    ''' Fills WComForm with formations ending in 'CPL FACE' whose FGroup is below 17, sorted by
    ''' name, keeping only FID 2 and the IDs listed below. A blank placeholder with ID 0 heads the
    ''' list.
    ''' </summary>
    Private Sub CPLoadManualForms()
        'populate combobox with reduced selection of CAP forms
        On Error Resume Next
        Dim DA As OleDbDataAdapter
        Dim ds As DataSet
        Dim sc As Integer, FID As Integer
        Dim FStr As String = ""


        ds = New DataSet
        Dim qry As String = "SELECT FormID, CtFormName, Description FROM Formations WHERE EndFormName = 'CPL FACE' AND FGroup < 17 ORDER BY CtFormName ASC;"
        DA = New OleDbDataAdapter(qry, Connection)
        DA.Fill(ds, "Forms")

        ' Immune is raised while the combo box is cleared and refilled, and lowered afterwards.
        Immune = True
        WComForm.Items.Clear()
        WComForm.Items.Add(New ListItem(0, "", "select target"))

        For sc = 0 To ds.Tables("Forms").Rows.Count - 1
            FID = CInt(ds.Tables("Forms").Rows(sc)(0))
            Select Case FID
                ' FID 2 is shown as "HOME" plus its description instead of its name.
                Case 2
                    FStr = "HOME " & ds.Tables("Forms").Rows(sc)(2).ToString
                    WComForm.Items.Add(New ListItem(FID, "", FStr))
                ' IDs 208, 226 and 227 here are also SquForm values that CPActClick tests for its
                ' default selection.
                Case 208, 226, 227, 280, 21, 22, 60, 61, 48, 57, 97, 98, 32, 42, 58, 59, 202, 203, 204, 205, 7, 8, 165, 166, 281 To 288
                    FStr = ds.Tables("Forms").Rows(sc)(1).ToString & " " & ds.Tables("Forms").Rows(sc)(2).ToString
                    WComForm.Items.Add(New ListItem(FID, "", FStr))
            End Select
        Next
        Immune = False

    End Sub


    'chat app

    Private Sub ChatLabels(sender As Object, e As RoutedEventArgs)
        'header label command
        On Error Resume Next


        ' The command is taken from the label name from its seventh character onward.
        Dim Lab As Label = sender
        Dim Lab2 As String = Mid(Lab.Name, 7)

        Select Case Lab2
            Case "Help"
                ToHelpWindow("Help.xps", 0, "13  Dorbevio.Net")
            Case "Host"
                ' Connecting is only possible when no session is active.
                If Chat = 0 Then
                    ' Both roles refuse when LayoutMode is 0 or 3, or when HexMode is 0 or above.
                    If LayoutMode = 0 Or LayoutMode = 3 Or HexMode > -1 Then
                        Msg = "To use Dorbevio.Net, please switch layout to List or Label Mode, using normal 4-Couple Square."
                        CallMessage(1, 2, 2, "Connect as Host", "")
                        Exit Sub
                    End If
                    ' Only the host path checks the licence.
                    If Licensed = 0 Then
                        Msg = "To use Dorbevio.Net as Host, the application must be fully licensed or in a try-out."
                        CallMessage(1, 2, 2, "Connect as Host", "")
                        Exit Sub
                    End If
                    ChatConnectHost()
                End If
            Case "Client"
                If Chat = 0 Then
                    If LayoutMode = 0 Or LayoutMode = 3 Or HexMode > -1 Then
                        Msg = "To use Dorbevio.Net, please switch layout to List or Label Mode, using normal 4-Couple Square."
                        CallMessage(1, 2, 2, "Connect as Client", "")
                        Exit Sub
                    End If
                    ChatConnectClient()
                End If

            Case "End"
                ChatEnd()

        End Select
        ' HidePanels runs after each command except the early exits above.
        HidePanels()
    End Sub

    Private Sub ChatButton_Click(sender As Object, e As RoutedEventArgs) Handles ChatButton.Click
        'end a live chat
        On Error Resume Next
        ChatEnd()
    End Sub

    ''' <summary>
    ''' A host (Chat 1) posts an "XX" frame and a client (Chat 2) a "QQ" frame, after confirmation;
    ''' MsgCode 3 cancels.
    ''' </summary>
    Private Sub ChatEnd()
        On Error Resume Next
        'end chat remotely for all participants

        Select Case Chat
            Case 1
                Msg = "Do you want to end this remote session for all participants?"
            Case 2
                Msg = "Do you want to quit this remote session?"
        End Select

        CallMessage(2, 12, 3, "End Session", "")
        If MsgCode = 3 Then Exit Sub

        Select Case Chat
            Case 1
                PostText = "XX" & UserName.PadRight(15) & "XYZ"
            Case 2
                PostText = "QQ" & UserName.PadRight(15) & "XYZ"
        End Select

        ChatPost()
        ChatStarted = False
        ' Waits 6000 ms after posting before ChatConfig(0) closes the connection and resets the
        ' state.
        Sleep(6000)
        ChatConfig(0)

    End Sub

    ''' <summary>
    ''' A host pushes its current state through ChatSyncToClient(-2, "S"), while a client asks the
    ''' host with an "SS" frame.
    ''' </summary>
    Private Sub ChatSync_Click(sender As Object, e As RoutedEventArgs) Handles ChatSync.Click
        'synchronize all clients to host
        On Error Resume Next

        Select Case Chat
            Case 1
                Msg = "This action will synchronize all Clients with the current state of your Routine."
                Msg &= vbNewLine & vbNewLine & "Continue?"
            Case 2
                Msg = "Request synchromization from Host?."
                Msg &= vbNewLine & vbNewLine & "Continue?"
        End Select

        CallMessage(2, 12, 3, "Synchronize", "")
        If MsgCode = 3 Then Exit Sub

        Select Case Chat
            Case 1
                ChatSyncToClient(-2, "S")
            Case 2
                ChatSend("SS" & UserName.PadRight(15) & "XYZ")
        End Select
    End Sub


    Private Sub ChatConnectHost()

        On Error Resume Next
        ' ReadyToQuit must pass, and ChatConfig(0) clears any existing session before the new one.
        If Not ReadyToQuit() Then Exit Sub
        ChatConfig(0)

        Msg = "Dorbevio will exchange commands with one or more participants (Clients) in a Dorbevio.Net session. "
        Msg &= "An Internet connection is required."
        Msg &= vbNewLine & vbNewLine & "Continue?"
        CallMessage(2, 12, 4, "Connect as Host", "")
        If MsgCode = 3 Then Exit Sub

        ' The session code shown to clients is derived from the serial in LbInfSerial.
        ChatCode = ChatNumCode(LbInfSerial.Content.ToString)

        ChatConfig(1)

    End Sub

    Private Sub ChatConnectClient()
        On Error Resume Next

        If Not ReadyToQuit() Then Exit Sub
        ChatConfig(0)

        ' Prompts until a valid code is entered or the user cancels. MaxLength is limited to 6
        ' while typing and put back to 20 for later prompts.
        Do
            Msg = "Dorbevio will exchange commands with a Host in a Dorbevio.Net session. "
            Msg &= "An Internet connection is reqired."
            Msg &= vbNewLine & "Please enter the session code received from your Host:"
            Messenger.TxtMInput.MaxLength = 6
            CallMessage(1, 35, 2, "Enter Host Code", "")
            Messenger.TxtMInput.MaxLength = 20
            ' In this input dialog, MsgCode 1 means cancel.
            If MsgCode = 1 Then Exit Sub

            ' A code is accepted only when it has exactly six characters and is not wholly
            ' numeric: "123456" is rejected, while "ab12cd" is accepted and stored as "AB12CD".
            If IsNumeric(Msg) Or Len(Msg) <> 6 Then
                Msg = "Invalid session code. Retry?"
                CallMessage(2, 12, 4, "Connect as Client", "")
                If MsgCode = 3 Then Exit Sub
            Else
                Exit Do
            End If
        Loop


        ChatCode = UCase(Msg)
        ChatConfig(2)

    End Sub

    ''' <summary>
    ''' Mode 0 disconnects and restores the editing UI. Mode 1 connects as host and mode 2 as
    ''' client, locking editing, options and speed.
    ''' </summary>
    Sub ChatConfig(ByVal Mode As Integer)
        Dim CPer As Integer
        Dim PRes As String = ""
        On Error GoTo Bypass

        Select Case Mode
            Case 0
                ' ChatClose is only called when a session is active.
                If Chat > 0 Then ChatClose()
                Chat = 0
                UserName = LbInfUser.Content.ToString
                LastReceived = ""
                ChatShow = 0
                ChatCode = ""
                ChatLab.Content = ""
                ChatLab.ToolTip = ""
                ChatLab.Background = GetColor(2)
                GrdChat.Visibility = Visibility.Hidden
                ChatTxt.Visibility = Visibility.Hidden
                ChatTxt.Background = GetColor(18)
                ChatButton.Tag = ""
                ChatTimer.Stop()
                SpeedScroll.IsEnabled = True
                BtRoutCrop.Visibility = Visibility.Visible
                BtRoutClear.Visibility = Visibility.Visible
                BtRevCall.Visibility = Visibility.Visible
                BtInsertCall.Visibility = Visibility.Visible
                BtRemoveCall.Visibility = Visibility.Visible
                OptChatNone.IsEnabled = True
                OptChatCalls.IsEnabled = True
                OptChatFull.IsEnabled = True
                OptChatConfirm.IsEnabled = True
                OptIntro.IsEnabled = True
                OptMini.IsEnabled = True

                GetShadows("")

            Case 1, 2
                StackOnOff(True)
                ResetSquare()
                LbVerify.Background = Brushes.LightBlue
                LbStack.BorderBrush = Brushes.DarkGray
                LbVerify.Content = "V"
                LbVerify.ToolTip = "VERIFYING"
                MustVerify = True

                BtRoutCrop.Visibility = Visibility.Hidden
                BtRoutClear.Visibility = Visibility.Hidden
                BtRevCall.Visibility = Visibility.Hidden
                BtInsertCall.Visibility = Visibility.Hidden
                BtRemoveCall.Visibility = Visibility.Hidden
                OptIntro.IsEnabled = False
                OptMini.IsEnabled = False
                ' IsLoad is raised around the radio change so ChatPermissions returns early and
                ' sends nothing, and Permission is set to 3 directly.
                IsLoad = True
                OptChatFull.IsChecked = True
                Permission = 3
                IsLoad = False
                GrdChat.Visibility = Visibility.Visible

                Dim Cod As String = ""
                Select Case Mode
                    Case 1
                        ' The host keys the URLs by its serial, while the client keys them by
                        ' ChatNumCode of the entered code, so the two meet only when these agree.
                        Cod = LbInfSerial.Content.ToString
                        SpeedScroll.Value = 38
                        SetDSpeed(38)
                    Case 2
                        Cod = ChatNumCode(ChatCode)
                        SpeedScroll.Value = 58
                        SetDSpeed(58)
                End Select

                SpeedScroll.IsEnabled = False

                ' Suffix 1 is the host-to-client channel and suffix 2 the client-to-host channel.
                ' The relay's address is the app setting RelayAddress (App.config).
                Dim Relay As String = If(System.Configuration.ConfigurationManager.AppSettings("RelayAddress"), "https://relay.example/prod/dancefloors/")
                HostToClient = Relay & Cod & "1/command"
                ClientToHost = Relay & Cod & "2/command"
                ' PRes is "TT", the name padded to 15 characters (PadRight never truncates), the
                ' time as MMddyyhhmm and "XYZ". It is built before the host's UserName becomes
                ' "HOST".
                PRes = Format(Now, "MMddyyhhmm")
                PRes = "TT" & UserName.PadRight(15) & PRes & "XYZ"

                Select Case Mode
                    Case 1
                        Chat = 1
                        ChatLab.ToolTip = "CONNECTED AS HOST"
                        ChatLab.Content = "HOST " & ChatCode
                        UserName = "HOST"
                        ' In the host handshake, PRes is posted via ChatStart(11) and Chat is
                        ' switched to the other role, after which ChatGet must return exactly
                        ' PRes. The same is then repeated on 12. Any mismatch, or Chat dropping to
                        ' 0, calls ChatError(0) and does a full reset.
                        If Not ChatStarted Then
                            PostText = PRes
                            ChatStart(11)

                            Chat = 2
                            ChatGet()
                            If Chat = 0 Or GetText <> PRes Then
                                ChatError(0)
                                ChatConfig(0)
                                Exit Sub
                            End If
                            PostText = PRes
                            ChatStart(12)
                            ' Chat goes back to 1 so the host role is restored after the check.
                            Chat = 1
                            ChatGet()
                            If Chat = 0 Or GetText <> PRes Then
                                ChatError(0)
                                ChatConfig(0)
                                Exit Sub
                            End If

                            ChatStarted = True
                            ChatButton.Tag = "H"
                            ChatLab.Background = GetColor(6)
                            Msg = "Connected to Dorbevio Server as Host."
                            Msg &= vbNewLine & vbNewLine & "Session Code: " & ChatCode
                            Msg &= vbNewLine & vbNewLine & "-this code appears on top of the routine list-"
                            CallMessage(1, 2, 2, "Web Host", "")
                        End If

                    Case 2
                        Chat = 2
                        ChatLab.ToolTip = "CONNECTED AS CLIENT"
                        ChatLab.Content = "CLIENT " & ChatCode
                        OptChatNone.IsEnabled = False
                        OptChatCalls.IsEnabled = False
                        OptChatFull.IsEnabled = False
                        OptChatConfirm.IsEnabled = False

                        ' The client runs the same handshake in reverse, 12 then 11, and ends with
                        ' Chat at 2.
                        If Not ChatStarted Then
                            PostText = PRes
                            ChatStart(12)
                            Chat = 1
                            ChatGet()
                            If Chat = 0 Or GetText <> PRes Then
                                ChatError(0)
                                ChatConfig(0)
                                Exit Sub
                            End If

                            PostText = PRes
                            ChatStart(11)
                            Chat = 2
                            ChatGet()
                            If Chat = 0 Or GetText <> PRes Then
                                ChatError(0)
                                ChatConfig(0)
                                Exit Sub
                            End If

                            ChatStarted = True
                            ChatButton.Tag = "C"
                            ChatLab.Background = GetColor(6)
                            Msg = "Connected to Dorbevio Server as Client."
                            CallMessage(1, 2, 2, "WebClient", "")
                            ' CPer is 100 if ChkSmart is checked, plus digits 1, 2, 3, 4 and 7 of
                            ' CallGroups weighted 1, 2, 4, 8 and 64. For example, "1101001" with
                            ' ChkSmart checked gives 100 + 1 + 2 + 8 + 64 = 175.
                            If ChkSmart.IsChecked Then CPer = 100
                            CPer += CInt(Mid(CallGroups, 1, 1)) + CInt(Mid(CallGroups, 2, 1)) * 2 + CInt(Mid(CallGroups, 3, 1)) * 4 + CInt(Mid(CallGroups, 4, 1)) * 8 + CInt(Mid(CallGroups, 7, 1)) * 64
                            ' The NN frame carries the three-digit list index, VerDate, the
                            ' three-digit CPer and the name.
                            PostText = "NN" & ChatGetLInd() & VerDate & Format(CPer, "000") & UserName.PadRight(15) & "XYZ"
                            ChatPost()

                        End If

                End Select

                ' The timer starts even when ChatStarted was already true and the handshake was
                ' skipped.
                ChatTime = 0
                ChatTimer.Start()

        End Select

        Exit Sub
Bypass:
        ' Any error resumes at the next statement.
        Resume Next
    End Sub

    ''' <summary>
    ''' Returns the selected routine index as three digits, or the last item's index when nothing is
    ''' selected. An empty list gives -1.
    ''' </summary>
    Function ChatGetLInd() As String
        On Error Resume Next
        If LstRoutine.SelectedIndex < 0 Then
            Return Format((LstRoutine.Items.Count - 1), "000")
        Else
            Return Format(LstRoutine.SelectedIndex, "000")
        End If
    End Function

    Private Sub ChatPermissions(sender As Object, e As RoutedEventArgs)
        On Error Resume Next
        If IsLoad Then
            Exit Sub
        End If
        Dim CalRad As RadioButton = CType(e.Source, RadioButton)
        If Not IsNothing(CalRad) Then
            ' The new permission level is taken from the clicked radio button's Tag.
            Permission = CalRad.Tag.ToString
        End If

        ' Only the host broadcasts the change, in a "PP" frame that ends in "YZ" rather than
        ' "XYZ".
        If Chat = 1 Then ChatSend("PP" & Permission & "YZ")

    End Sub

End Class
