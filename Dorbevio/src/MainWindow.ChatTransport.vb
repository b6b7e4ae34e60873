Imports System.Net
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region " Components "

    ' Web Client

#End Region

    ''' <summary>
    ''' Runs a polled chat link between a host (Chat = 1) and a client (Chat = 2) by posting and
    ''' downloading plain strings at the HostToClient and ClientToHost addresses. Each side keeps
    ''' two WebClients: ChatNet1 always serves HostToClient and ChatNet2 always serves ClientToHost,
    ''' so a side posts on one and reads the other. ChatTimer_Tick drives the loop: it handles the
    ''' GetText fetched on the previous tick, drains ChatList, then calls ChatGet for the next tick.
    ''' Commands are 30-character records (code, sequence, payload, padded user name), checked for
    ''' order in ChatFromList and built in ChatSend. ChatNumCode turns a four-digit number into a
    ''' six-letter code and back.
    ''' </summary>
    Public Function ChatNumCode(ByVal code As String) As String

        Dim GetAll As Boolean = True
        Dim FinalList As String = ""
        Dim BitFlip As String = ""
        Dim BitLog As String = ""
        Dim JBit As Integer
        Dim NBits(4) As String
        Dim ANum As Integer
        Dim Added As Integer
        Dim i As Integer

        On Error Resume Next

        ' Non-numeric input is read as a six-letter code to decode; numeric input is read as four
        ' digits to encode.
        Select Case IsNumeric(code)
            Case False

                ' Decode
                NBits(0) = ""
                FinalList = "0000"
                ' The last letter picks one of the 24 orderings, and each digit letter is written
                ' back to the slot that ordering gave it.
                BitFlip = ChatJCode(Right(code, 1))
                For i = 1 To 4
                    Mid$(FinalList, Mid$(BitFlip, i, 1), 1) = Mid$(code, i + 1, 1)
                Next i
                For i = 1 To 4
                    ' Letters map back as (Asc - 66) \ 2, so B gives 0, D gives 1, and so on up to
                    ' T giving 9.
                    ANum = Asc(Mid$(FinalList, i, 1))
                    If ANum = 66 Then
                        JBit = 0
                    Else
                        JBit = (ANum - 66) \ 2
                    End If
                    ' Adding 2, 2, 0 and 9 mod 10 reverses the offsets subtracted when encoding.
                    Select Case i
                        Case 1 : JBit = JBit + 2
                        Case 2 : JBit = JBit + 2
                        Case 3 : JBit = JBit + 0
                        Case 4 : JBit = JBit + 9
                    End Select
                    If JBit > 9 Then JBit = JBit - 10
                    If i > 2 Then Added = Added + JBit
                    NBits(0) = NBits(0) & JBit
                Next i
                ' The first letter is 70 plus the sum of digits 3 and 4. A code whose checksum
                ' does not match returns an empty string. For example, "MTBLHB" unshuffles to
                ' TBHL, which gives 1234, and 3 + 4 = 7 matches Asc("M") - 70.
                If Added = Asc(Mid$(code, 1, 1)) - 70 Then
                    Return NBits(0)
                End If
                Return ""

            Case True

                ' Encode
                For i = 1 To 4
                    ' Digits 3 and 4 are summed before the offset, so the checksum covers the
                    ' plain digits.
                    JBit = Mid$(code, i, 1)
                    If i > 2 Then Added = Added + JBit
                    Select Case i
                        Case 1 : JBit = JBit - 2
                        Case 2 : JBit = JBit - 2
                        Case 3 : JBit = JBit - 0
                        Case 4 : JBit = JBit - 9
                    End Select
                    ' Each digit is shifted down by its offset mod 10, then stored as Chr(d * 2 +
                    ' 66). For example, 1234 becomes T, B, H, L.
                    If JBit < 0 Then JBit = JBit + 10
                    Select Case JBit
                        Case 0 : NBits(i) = "B"
                        Case Else : NBits(i) = Chr(JBit * 2 + 66)
                    End Select
                Next i
                Randomize()
                ' The key letter is A to X at random, and each letter has one entry in ChatJCode.
                BitLog = Chr(Int(24 * Rnd()) + 65)
                BitFlip = ChatJCode(BitLog)
                For i = 1 To 4
                    ' Each output slot takes NBits at the position named by the ordering. With key
                    ' B ("1243"), T B H L becomes T B L H.
                    FinalList = FinalList & NBits(Mid$(BitFlip, i, 1))
                Next i
                ' With a checksum of 7 this gives "MTBLHB": the checksum letter, the four shuffled
                ' letters, then the key.
                FinalList = Chr(Added + 70) & FinalList & BitLog
                Return FinalList
        End Select
        Return ""

    End Function

    Private Function ChatJCode(ByVal JTag As String) As String

        On Error Resume Next
        ' The letters A to X map, in order, to the 24 orderings of positions 1 to 4, listed
        ' lexicographically. Any other tag returns an empty string.
        Select Case JTag
            Case "A" : Return "1234"
            Case "B" : Return "1243"
            Case "C" : Return "1324"
            Case "D" : Return "1342"
            Case "E" : Return "1423"
            Case "F" : Return "1432"
            Case "G" : Return "2134"
            Case "H" : Return "2143"
            Case "I" : Return "2314"
            Case "J" : Return "2341"
            Case "K" : Return "2413"
            Case "L" : Return "2431"
            Case "M" : Return "3124"
            Case "N" : Return "3142"
            Case "O" : Return "3214"
            Case "P" : Return "3241"
            Case "Q" : Return "3412"
            Case "R" : Return "3421"
            Case "S" : Return "4123"
            Case "T" : Return "4132"
            Case "U" : Return "4213"
            Case "V" : Return "4231"
            Case "W" : Return "4312"
            Case "X" : Return "4321"
        End Select
        Return ""

    End Function

    ''' <summary>
    ''' Id 11 builds the host-to-client WebClient and id 12 builds the client-to-host one. ChatPost
    ''' then posts whatever PostText holds on the channel chosen by Chat, not by id.
    ''' </summary>
    Public Sub ChatStart(ByVal id As Integer)

        Try
            Select Case id
                Case 11

                    ChatNet1 = New WebClient
                    Sleep(4000)                                                 ' Alternative if no DoEvents available
                    ChatNet1.BaseAddress = ""
                    ChatNet1.UseDefaultCredentials = True
                    ChatPost()

                Case 12

                    ChatNet2 = New WebClient
                    Sleep(4000)                                                 ' Alternative if no DoEvents available
                    ChatNet2.BaseAddress = ""
                    ChatNet2.UseDefaultCredentials = True
                    ChatPost()

            End Select

        Catch ex As Exception

            ChatLab.Background = GetColor(4)
            ' Ids 11 and 12 fall in the 10 To 13 range of ChatError, which also sets Chat to 0.
            ChatError(id)
            Return
        End Try

    End Sub

    ''' <summary>
    ''' Posts "XYZ" as host and then as client, pausing 1 s before disposing each client. Errors are
    ''' skipped, so a missing client does not stop the other from closing. Chat is left at 2.
    ''' </summary>
    Public Sub ChatClose()

        On Error Resume Next

        Chat = 1
        PostText = "XYZ"
        ChatPost()
        Sleep(1000)
        ChatNet1.Dispose()

        Chat = 2
        PostText = "XYZ"
        ChatPost()
        Sleep(1000)
        ChatNet2.Dispose()

    End Sub

    Public Sub ChatError(ByVal id As Integer)

        On Error Resume Next

        ' Only ids 0 and those above 9 end the session by setting Chat to 0. Command errors 1 to 5
        ' leave it running.
        Select Case id

            Case 0 : Msg = "Could not communicate with server (" & Chat & ")."

            Case 10 To 13 : Msg = "Could not start Internet Connection at this time." & vbCrLf & vbCrLf & "Make sure you are connected to the Internet and try again."

            Case 1 : Msg = "Error posting command"

            Case 2, 3 : Msg = "Error requesting command"

            Case 4, 5 : Msg = "Error retrieving command"

        End Select

        CallMessage(3, 2, 2, "Web Error" & id, "")
        If id = 0 Or id > 9 Then Chat = 0

    End Sub

    Public Sub ChatPost()

        Try

            ' The host posts on ChatNet1 to HostToClient and the client posts on ChatNet2 to
            ' ClientToHost. A busy client or an exception means nothing is posted for this call.
            Select Case Chat

                Case 1
                    If Not ChatNet1.IsBusy Then
                        ChatNet1.UploadString(HostToClient, "command=" & PostText)
                    End If

                Case 2
                    If Not ChatNet2.IsBusy Then
                        ChatNet2.UploadString(ClientToHost, "command=" & PostText)
                    End If

            End Select

        Catch ex As Exception

        End Try

    End Sub

    Public Sub ChatGet()

        ' Clearing GetText first means a busy client or a failed download leaves it empty, and the
        ' timer treats empty text as nothing received.
        GetText = ""

        Try

            ' Each side reads the opposite channel from the one it posts on: the host reads
            ' ClientToHost, the client reads HostToClient.
            Select Case Chat

                Case 1
                    If Not ChatNet2.IsBusy Then
                        GetText = ChatNet2.DownloadString(ClientToHost)
                    End If

                Case 2
                    If Not ChatNet1.IsBusy Then
                        GetText = ChatNet1.DownloadString(HostToClient)
                    End If

            End Select

        Catch ex As Exception
            GetText = ""
        End Try

    End Sub

    Public Sub ChatProcess(ByVal txt As String)

        On Error Resume Next
        ' Text with "XY" as its 2nd and 3rd characters, or starting with "TT", is only recorded as
        ' LastReceived. This keeps the timer from handing it back again.
        If Mid$(txt, 2, 2) = "XY" Or Mid$(txt, 1, 2) = "TT" Then
            LastReceived = txt
            Exit Sub
        End If

        If MRun = False And Exec = 0 Then                   ' If skipping command processing, don't accept commands
            If Right$(txt, 2) = "YZ" Then                   ' Received a standard return response
                ' A YZ response is dropped while queued commands remain. It is not queued, so it
                ' runs only if it arrives again once ChatList is empty.
                If ChatList.Count > 0 Then Exit Sub         ' Do not immediately execute a return from the other side
                Select Case Chat
                    Case 1 : ChatExecuteAsHost(txt)
                    Case 2 : ChatExecuteAsClient(txt)
                End Select
            Else
                ChatAddToList(txt)                          ' If not an execution command, process command in order
            End If
        End If

    End Sub

    Private Sub ChatTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs)

        Static IdleTicks As Integer

        On Error GoTo L0


        ' The existing comment treats 7200 ticks as two hours. Answer code 3 calls ChatConfig(0)
        ' and ends the tick; any other answer restarts the count.
        ChatTime = ChatTime + 1

        If ChatTime > 7200 Then                 ' 2 hour timeout
            Msg = "Timeout: Do you want to continue this Dorbevio.Net session?"
            CallMessage(2, 12, 4, "Web Session Timer", "")
            If MsgCode = 3 Then
                ChatConfig(0)
                Exit Sub
            Else
                ChatTime = 0
            End If
        End If

        ' ChatShow is set to 7 when a note is shown, so the chat text hides itself after seven
        ' ticks.
        If ChatShow > 0 Then
            ChatShow = ChatShow - 1
            If ChatShow = 0 Then
                ChatTxt.Visibility = Windows.Visibility.Collapsed
                ChatTxt.Text = ""
            End If
        End If

        ' While MAppIns is 0, a multi-select routine list is reset to single selection, the client
        ' is told through ChatSyncToClient, and the rest of this tick is skipped.
        If MAppIns = 0 And LstRoutine.SelectionMode = SelectionMode.Multiple Then
            LstRoutine.SelectionMode = SelectionMode.Single
            LstRoutine.SelectedIndex = -1
            ChatSyncToClient(-2, "M")
            Exit Sub
        End If

        If MRun = False And Exec = 0 Then                   ' If skipping command processing, don't accept commands
            ' GetText was fetched at the end of the previous tick. Comparing it with LastReceived
            ' stops the same server text being processed on every poll.
            If GetText <> "" And GetText <> LastReceived Then
                ChatProcess(GetText)
                IdleTicks = 0
            Else
                IdleTicks = IdleTicks + 1
            End If
            If ChatList.Count > 0 Then ChatFromList()       ' If commands in List, process commands in order
            ' Fetching last means the text is processed on the following tick, after the list has
            ' been drained.
            ChatGet()
        End If

        Exit Sub

L0:
        ' Resume Next carries on at the statement after the one that failed, so a single error
        ' does not end the tick.
        Resume Next

    End Sub

    Public Sub ChatFromList()

        ' LastListSeq keeps the last accepted sequence number between calls. It starts at -1, so
        ' the first command is always accepted.
        Static LastListSeq As Integer = -1

        Dim chk As String = ""
        Dim Ind As String = ""
        Dim Forward As String = ""
        Dim NPart As String = ""
        Dim EName As String = ""

        On Error Resume Next

        Do

            If ChatList.Count = 0 Then Exit Sub
            chk = ChatList(0)                   ' Check first command
            Select Case Chat
                Case 1
                    ' The host only accepts records whose sequence field equals ChatGetLInd(),
                    ' which is the value a client writes there in ChatSend. Mismatches are
                    ' discarded with colour 6.
                    If Mid$(chk, 3, 3) <> ChatGetLInd() Then            ' If not from where expecting, skip
                        ChatLab.Background = GetColor(6)
                        ChatList.RemoveAt(0)
                        Continue Do
                    End If
                Case 2
                Case Else
                    Exit Sub
            End Select
            Ind = Mid$(chk, 3, 3)
            ' Sequences wrap from 990 to 0, so a gap of 500 or more counts as a wrap. For example,
            ' with last 985, 3 is accepted; with last 5, 988 is rejected as stale. An equal number
            ' is rejected as a duplicate.
            If (Ind <= LastListSeq And LastListSeq - Ind < 500) Or (Ind - LastListSeq > 500 And LastListSeq >= 0) Then   ' If not newer than last executed, allowing for the loop from 990 back to 0, reject it
                ChatLab.Background = GetColor(6)
                ChatList.RemoveAt(0)
            Else
                Exit Do                                         ' Found command to process
            End If
        Loop

        ' Found a command to process
        LastListSeq = Ind

        ' Continue Processing Chat Command
        ChatLab.Background = GetColor(5)
        ' Record layout: characters 1-2 hold the code, 3-5 the sequence, 6-15 the payload, and
        ' 16-30 the user name padded to 15.
        NPart = Trim$(Mid$(chk, 16))            ' User name
        ' The host takes on the sender's name while it runs the command, then goes back to HOST at
        ' the end.
        If Chat = 1 Then UserName = NPart

        Select Case Mid$(chk, 1, 2)

            Case "AA"
                Forward = "clicked " & GetActName(Mid$(chk, 10, 2), SquForm) & " Label"
                SetActsFromCode(Mid$(chk, 6, 4))                ' Act Code
                ActCode = GetActCode(SquForm)
                ListCalls(0)
                CheckOuts(SquForm)
                SetActMark(0)

            Case "CC"
                ' A 997 in characters 10-12 marks a designation that uses a four-character index
                ' from position 6. Otherwise the index is characters 7-9.
                If Mid$(chk, 10, 3) = "997" Then
                    EName = CallArray(Mid$(chk, 6, 4)).FullName
                    Forward = "designates " & EName
                Else
                    EName = CallArray(Mid$(chk, 7, 3)).FullName
                    Forward = "calls " & EName
                End If
                AddToStack(Mid$(chk, 6, 7), EName)                            'Add Inserted Call / Call Index to the current Action Stack

        End Select

        ChatList.RemoveAt(0)

        If Chat = 1 Then
            ' The host rewrites the name field and drops the sequence field, because ChatSend
            ' inserts its own SendSeq before forwarding.
            Mid$(chk, Len(chk) - 14, 15) = NPart.PadRight(15)
            ChatSend(Mid$(chk, 1, 2) & Mid$(chk, 6))            ' Send the command to the client
        End If

        ChatTxt.Text = NPart & vbCrLf & Forward
        ChatTxt.Background = GetColor(18)
        ChatShow = 7
        ChatTxt.Visibility = Windows.Visibility.Visible

        If Chat = 1 Then UserName = "HOST"

    End Sub

    Public Sub ChatSend(ByVal cmd As String)

        ' SendSeq runs from 0 to 990 and then wraps to 0, which matches the wrap window that
        ' ChatFromList uses.
        Static SendSeq As Integer = -1

        Dim FCode As String
        Dim chk As String
        Dim ChatNote As String = ""

        On Error Resume Next

        FCode = Mid(cmd, 1, 2)

        If Chat = 2 Then
            ' Permission 0 blocks every client command and permission 1 allows only the listed
            ' codes; either block shows a note instead of posting. Permission 2 posts with a
            ' confirmation note.
            Select Case Permission                                  ' Client check permission
                Case 0
                    VBeep(5)
                    ChatNote = "Command not permitted"
                    GoTo L0
                Case 1
                    Select Case FCode                               ' User Permission List
                        Case "AA", "LL", "CC", "II", "RR", "FF"
                        Case Else
                            VBeep(5)
                            ChatNote = "Command not permitted"
                            GoTo L0
                    End Select
                Case 2                                              ' Confirmation List
                    Select Case FCode
                        Case "AA", "LL", "CC", "II", "RR", "FF"
                            VBeep(4)
                            ChatNote = "Waiting for Confirmation by Host"
                    End Select
                    VBeep(4)
            End Select
        End If


        If Chat = 1 Then
            SendSeq = SendSeq + 1
            If SendSeq > 990 Then SendSeq = 0
        End If

        Select Case FCode                                          ' Messages with Indexes
            Case "CC", "AA"
                chk = "000000000000000"
                Select Case Chat
                    Case 1
                        ' The host stamps its own sequence, while the client stamps ChatGetLInd()
                        ' for the host to check.
                        cmd = FCode & Format(SendSeq, "000") & Mid(cmd, 3)
                    Case 2
                        cmd = FCode & ChatGetLInd() & Mid(cmd, 3)
                End Select
                ' The command is laid over fifteen zeros, so a shorter command is padded with 0
                ' and a longer one is cut at 15. Adding the 15-character name gives a 30-character
                ' record.
                Mid$(chk, 1, Len(cmd)) = cmd
                cmd = chk & UserName.PadRight(15)
                If Chat = 1 Then
                    ' Unless the last post was a YZ response, the host sends up to two earlier
                    ' records with the new one. With a 90-character LastSent, its last 60
                    ' characters plus the new 30 are posted.
                    If Right(LastSent, 2) = "YZ" Then
                    Else
                        Select Case Len(LastSent)
                            Case 30, 60
                                cmd = LastSent & cmd
                            Case 90
                                cmd = Mid(LastSent, 31) & cmd
                        End Select
                    End If
                End If
            Case Else
                If Chat = 1 Then
                    ' Before a non-indexed command, the host writes "XYZ" straight to the client's
                    ' channel, then stores Permission in the third character from the end.
                    ChatNet2.UploadString(ClientToHost, "command=XYZ")
                    Mid$(cmd, Len(cmd) - 2, 1) = Permission
                End If
        End Select

        LastSent = cmd
        PostText = cmd
        ChatPost()

L0:
        If ChatNote <> "" Then
            ChatTxt.Text = ChatNote
            ChatTxt.Background = GetColor(19)                        ' Error Msg Color
            ChatShow = 7
            ChatTxt.Visibility = Windows.Visibility.Visible
        End If

    End Sub

    Public Sub ChatAddToList(ByVal txt As String)

        Dim ent As String
        Dim i As Integer

        ent = Mid(txt, 1, 2)
        On Error Resume Next

        ChatLab.Background = GetColor(5)
        ' Splits the text into 30-character records. With 90 characters, records start at 1, 31
        ' and 61. A trailing part shorter than 30 is ignored.
        For i = 1 To Len(txt) - 29 Step 30
            ChatList.Add(Mid(txt, i, 30))
        Next i

        ' Resent records are exact duplicates, so Distinct drops them, and ChatFromList rejects
        ' any that were already run.
        ChatList = ChatList.Distinct.ToList
        ' Storing the raw text lets the timer skip it when the next poll returns the same post.
        LastReceived = txt
        ChatFromList()

    End Sub

End Class
