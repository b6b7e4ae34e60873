' Converts between the ActCol slot states and a four-character active code, and builds the names,
' spoken text and dancer strings that go with them. In the code, character 1 comes from SelArr.
' Character 2 holds the primary slot (1–6), character 3 a stage slot as a mapped digit, and
' character 4 slot 13 or 14. AltGetActCode reads the slots into a code, and SetActsFromCode writes
' a code back into the slots and then repaints them through SyncALabs. SetActsFromCmd turns a
' command ID into a code and applies it. GetIDFromActCode goes the other way, producing IDs in the
' form SetActsFromCmd decodes. When CPMode is set or HexMode is above -1, the work is handed to
' the CP or Hex routines.
Imports System.Speech.Synthesis
Imports System.Windows.Controls
Imports System.Timers
Imports System.Windows
Imports System.Security.Cryptography

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Reads ActCol, where 2 marks an active slot, and takes only the first active slot for each
    ''' code position. It also rebuilds CrtActName and updates LbKeyAct, and in CPMode it also
    ''' updates LbCPInfo.
    ''' </summary>
    Public Function AltGetActCode(ByVal FormID As Integer) As String

        'Returns a 4 digit active code.

        Dim AcCol, AcX1, MovedSlot, HdMoved, LabX, ActNo As Integer
        Dim YCode, YCode1, YCode2, YCode3 As String
        Dim FixedPrimary As Integer
        YCode = ""
        YCode1 = ""

        ' Any failing step, such as an out-of-range ActCol or ActShort index, is skipped and the
        ' code built so far is still returned.
        On Error Resume Next
        ' Build an address active code
        Dim TempCode As String = "0000"
        CrtActName = ""
        FixedPrimary = 0
        AltActs = 0
        ' When AltHdTag is set, the active flag of slot 1 moves to that slot for the length of the
        ' scan, so that the code carries the alternate slot's number. The move is undone further
        ' down.
        If ActCol(1) = 2 And AltHdTag > 0 Then
            ActCol(1) = 0
            ActCol(AltHdTag) = 2
            MovedSlot = 1
            HdMoved = 1
            AltActs = 1
        End If
        ' This does the same for slot 2 through AltSdTag. If both slots move, MovedSlot ends as 2
        ' and HdMoved records the first move.
        If ActCol(2) = 2 And AltSdTag > 0 Then
            ActCol(2) = 0
            ActCol(AltSdTag) = 2
            MovedSlot = 2
            AltActs = 2
        End If
        ' For example, SelArr = 2 gives "3000". When SelArr is 0 or less, the code starts as
        ' "1000".
        If SelArr > 0 Then Mid$(TempCode, 1, 1) = SelArr + 1 Else TempCode = "1000"

        'Primary addresses
        Select Case FixedPrimary
            Case 0  'actives and stage addresses
                ' Only the lowest active slot from 1 to 6 is coded, and Exit For stops at it.
                For AcX1 = 1 To 6
                    If ActCol(AcX1) = 2 Then
                        Select Case AcX1
                            Case 1 'neutral first
                                ' HdSwap exchanges the digits of slots 1 and 2, so slot 1 is coded
                                ' as "2" and slot 2 as "1".
                                If HdSwap = 0 Then Mid$(TempCode, 2, 1) = "1" Else Mid$(TempCode, 2, 1) = "2"
                            Case 2 'neutral second
                                If HdSwap = 0 Then Mid$(TempCode, 2, 1) = "2" Else Mid$(TempCode, 2, 1) = "1"
                            Case Else
                                Mid$(TempCode, 2, 1) = CStr(AcX1)
                        End Select
                        ' When a slot was moved, the name uses the short name of the original slot
                        ' 1 or 2. For example, with slot 1 moved to AltHdTag = 5, the digit is "5"
                        ' and the name is ActShort(1).
                        Select Case AltActs
                            Case 0  'any address first (normal)
                                CrtActName = CrtActName & ActShort(AcX1) & " "
                            Case 1 'secondary neutral first
                                CrtActName = CrtActName & ActShort(AltActs) & " "
                            Case 2
                                CrtActName = CrtActName & ActShort(AltActs) & " "
                            Case 3
                                CrtActName = CrtActName & ActShort(AcX1) & " "
                            Case 4
                                CrtActName = CrtActName & ActShort(AcX1) & " "
                            Case 5
                                CrtActName = CrtActName & ActShort(AcX1) & " "
                            Case 6
                                CrtActName = CrtActName & ActShort(AcX1) & " "
                        End Select
                        Exit For
                    End If
                Next
                'Stage addresses
                If ActCol(7) = 2 Then
                    ' Position 3 takes the first active stage slot in the order 7, 8, 11, 12, 9,
                    ' 10, 15, 16, which are coded as 1, 2, 5, 6, 7, 8, 3, 4. SetActsFromCode uses
                    ' the inverse of this map.
                    Mid$(TempCode, 3, 1) = "1"
                    CrtActName = CrtActName & ActShort(7) & " "
                Else
                    If ActCol(8) = 2 Then
                        Mid$(TempCode, 3, 1) = "2"
                        CrtActName = CrtActName & ActShort(8) & " "
                    Else
                        If ActCol(11) = 2 Then
                            Mid$(TempCode, 3, 1) = "5"
                            CrtActName = CrtActName & ActShort(11) & " "
                        Else
                            If ActCol(12) = 2 Then
                                Mid$(TempCode, 3, 1) = "6"
                                CrtActName = CrtActName & ActShort(12) & " "
                            Else
                                If ActCol(9) = 2 Then
                                    Mid$(TempCode, 3, 1) = "7"
                                    CrtActName = CrtActName & ActShort(9) & " "
                                Else
                                    If ActCol(10) = 2 Then
                                        Mid$(TempCode, 3, 1) = "8"
                                        CrtActName = CrtActName & ActShort(10) & " "
                                    Else
                                        If ActCol(15) = 2 Then
                                            Mid$(TempCode, 3, 1) = "3"
                                            CrtActName = CrtActName & ActShort(15) & " "
                                        Else
                                            If ActCol(16) = 2 Then
                                                Mid$(TempCode, 3, 1) = "4"
                                                CrtActName = CrtActName & ActShort(16) & " "
                                            Else
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
                'End Stage addresses
                For AcX1 = 13 To 14
                    ' Slot 13 is coded as "1" and slot 14 as "2". Slot 13 wins if both are active.
                    If ActCol(AcX1) = 2 Then
                        Mid$(TempCode, 4, 1) = CStr(AcX1 - 12)
                        CrtActName = CrtActName & ActShort(AcX1) & " "
                        Exit For
                    End If
                Next
            Case > 0
                Mid$(TempCode, 2, 1) = CStr(FixedPrimary)
                Select Case AltActs
                    Case 0 ' Treat as normal.
                        CrtActName = CrtActName & ActShort(FixedPrimary) & " "
                    Case 1
                        CrtActName = CrtActName & ActShort(1) & " "
                    Case 2
                        CrtActName = CrtActName & ActShort(2) & " "
                    Case 3
                        CrtActName = CrtActName & ActShort(11) & " "
                    Case 4
                        CrtActName = CrtActName & ActShort(12) & " "
                    Case 5, 6
                        CrtActName = CrtActName & ActShort(1) & " " & YCode1 & " "
                End Select
                If ActCol(13) = 2 Then
                    Mid$(TempCode, 4, 1) = "1"
                    CrtActName = CrtActName & ActShort(13) & " "
                End If
        End Select

        ' With no slot found, the name reads "ALL " and the code keeps zeros in positions 2 to 4.
        If CrtActName = "" Then CrtActName = "ALL "

        If CrtMode = 15 Then
        End If

        ' Restores the slots moved above. Slot 1 or 2 is active again, the alternate slot drops to
        ' 1, and its tag is copied into slot 1 or 2.
        If MovedSlot > 0 Then
            ActCol(MovedSlot) = 2
            If MovedSlot = 1 Then
                ActCol(AltHdTag) = 1 : ActTag(1) = ActTag(AltHdTag)
            Else
                ActCol(AltSdTag) = 1 : ActTag(2) = ActTag(AltSdTag)
            End If
        End If
        ' When both slots were moved, MovedSlot only records 2, so slot 1 has to be restored here
        ' or it would stay at 0.
        If HdMoved = 1 And MovedSlot = 2 Then
            ActCol(1) = 2 : ActCol(AltHdTag) = 1 : ActTag(1) = ActTag(AltHdTag)
        End If

        ' In CPMode a missing primary digit is filled in: "1" for the listed form IDs and "3" for
        ' every other form.
        If CPMode Then
            If Mid(TempCode, 2, 1) = "0" Then
                Select Case FormID
                    Case 2, 4, 208, 226, 227, 280
                        Mid$(TempCode, 2, 1) = "1"
                    Case Else
                        Mid$(TempCode, 2, 1) = "3"
                End Select
            End If
            ' CPGetActName receives the last three characters, positions 2 to 4.
            LbKeyAct.Content = CPGetActName(Mid(TempCode, 2))
            LbCPInfo.Content = TempCode
        Else
            LbKeyAct.Content = UCase(CrtActName)
        End If

        AltGetActCode = TempCode

    End Function

    ''' <summary>
    ''' Repaints the 18 slot labels from ActCol(0..17). It returns without doing anything while MRun
    ''' is set.
    ''' </summary>
    Private Sub SyncALabs()

        ' Sync alabs
        On Error Resume Next

        If MRun Then Exit Sub

        ' SPL mode forces slots 0, 1, 2, 14, 15 and 16 to state 0 before painting.
        If SPLMode Then
            ActCol(0) = 0
            ActCol(1) = 0
            ActCol(2) = 0
            ActCol(14) = 0
            ActCol(15) = 0
            ActCol(16) = 0
        End If
        ' Slots 11 and 12 are never shown in state 0. They are raised to at least 1.
        If ActCol(11) = 0 Then ActCol(11) = 1
        If ActCol(12) = 0 Then ActCol(12) = 1

        ' Each label maps to a fixed slot index, so renaming or reordering the labels changes
        ' which slot they show.
        AppLabelZero.Background = GetColor(ActCol(0))
        AppLabelOne.Background = GetColor(ActCol(1))
        AppLabelTwo.Background = GetColor(ActCol(2))
        AppLabelThree.Background = GetColor(ActCol(3))
        AppLabelFour.Background = GetColor(ActCol(4))
        ActiveLabelOne.Background = GetColor(ActCol(5))
        ActiveLabelTwo.Background = GetColor(ActCol(6))
        AppLabelSeven.Background = GetColor(ActCol(7))
        AppLabelEight.Background = GetColor(ActCol(8))
        AppLabelNine.Background = GetColor(ActCol(9))
        AppLabelTen.Background = GetColor(ActCol(10))
        ActiveLabel11.Background = GetColor(ActCol(11))
        ActiveLabel12.Background = GetColor(ActCol(12))
        PrimaryLabel13.Background = GetColor(ActCol(13))
        PrimaryLabel14.Background = GetColor(ActCol(14))
        ActiveLabel15.Background = GetColor(ActCol(15))
        ActiveLabel16.Background = GetColor(ActCol(16))
        ActiveLabel17.Background = GetColor(ActCol(17))

    End Sub


    ''' <summary>
    ''' Writes a four-character code into ActCol, using the inverse of AltGetActCode's mapping. The
    ''' first character is ignored.
    ''' </summary>
    Public Sub SetActsFromCode(ByVal ActStr As String)

        Dim ACol As Integer
        Dim YStr As String = ""
        Dim NStr As String = ""

        On Error Resume Next

        If CPMode Then
            CPSetActsFromCode(ActStr)
            Exit Sub
        End If
        ' This records slots 1 to 16 as a digit string before the change. It then drops every
        ' nonzero slot to 1, while slots at 0 stay unavailable.
        For X As Integer = 1 To 16
            YStr = YStr + CStr(ActCol(X))
            If ActCol(X) <> 0 Then ActCol(X) = 1
        Next
        ActCol(0) = 2 'Always set last actives toggle to New

        ' An empty code leaves every slot at 1 and ActCol(0) at 2, but skips the ActChanged
        ' update, the repaint and SetActMark.
        If ActStr = "" Then
            Exit Sub
        End If
        ' The primary digit is used directly as the slot index. For example, "0300" activates slot
        ' 3.
        ACol = CInt(Mid$(ActStr, 2, 1))
        If ACol > 0 Then
            ActCol(0) = 1
            ActCol(ACol) = 2
        End If
        ' This maps 1, 2, 5, 6 to slots 7, 8, 11, 12, maps 7, 8 to slots 9, 10, and maps 3, 4 to
        ' slots 15, 16. For example, "0050" activates slot 11.
        ACol = CInt(Mid$(ActStr, 3, 1))
        If ACol > 0 Then
            ActCol(0) = 1 'Make high-low valid for last call actives toggle
            Select Case ACol
                Case 1, 2, 5, 6
                    ActCol(ACol + 6) = 2
                Case 7, 8
                    ActCol(ACol + 2) = 2
                Case 3
                    ActCol(15) = 2
                Case 4
                    ActCol(16) = 2
            End Select
        End If
        ' A last digit of 1 activates slot 13 and a last digit of 2 activates slot 14. Only slot
        ' 14 clears the all-active toggle in ActCol(0).
        ACol = CInt(Mid$(ActStr, 4, 1))
        If ACol > 0 Then
            ActCol(ACol + 12) = 2
            If ACol = 2 Then
                ActCol(0) = 1
            End If
        End If

        For X As Integer = 1 To 16
            NStr = NStr + CStr(ActCol(X))
        Next
        ' ActChanged is True only if some slot from 1 to 16 ends in a different state than it had
        ' before the call.
        If NStr <> YStr Then
            ActChanged = True
        Else
            ActChanged = False
        End If
        SyncALabs()

        SetActMark(0)

    End Sub

    ''' <summary>
    ''' Applies the active settings that go with a command ID and returns False only when the CP
    ''' routine rejects it.
    ''' </summary>
    Public Function SetActsFromCmd(ByVal CmdID As Integer) As Boolean

        Dim TriAlt As Boolean
        Dim MCod, TempCode As String

        TempCode = ""

        On Error Resume Next

        ' Any HexMode of 0 or above bypasses all of the logic below.
        If HexMode > -1 Then
            Return HexSetActsFromCmd(CmdID)
        End If

        ' Command 1195 only sets slot 17 and returns before the code, the call list and the marks
        ' are refreshed.
        If CmdID = 1195 Then
            ActCol(17) = 2
            ActiveLabel17.Background = GetColor(2)
            Return True
        End If

        ' Every other command clears slot 17 back to 1.
        ActCol(17) = 1
        ActiveLabel17.Background = GetColor(1)

        If CPMode Then
            If Not CPSetActsFromCmd(CmdID) Then Return False
        Else
            Select Case CmdID
                ' The all-zero code returns every slot to 1 and sets ActCol(0) back to 2.
                Case 1100  'CA end or >6 people when CA get reset
                    TempCode = "0000"
                Case 1191  'No actives
                    ' This command, and 1193 and 1194 below, set the slot to 1 and hand the change
                    ' to ActClick, returning before the later refresh.
                    ActCol(13) = 1
                    ActClick(13, 1)
                    Return True
                Case 1192
                    ' "0002" activates slot 14.
                    TempCode = "0002"
                Case 1193
                    ActCol(15) = 1
                    ActClick(15, 1)
                    Return True
                Case 1194
                    ActCol(16) = 1
                    ActClick(16, 1)
                    Return True
                Case Else

                    Dim XX, A1, A2 As Integer
                    ' The third and fourth digits of the ID become the primary and stage digits.
                    ' For example, 1135 gives "0350", which activates slots 3 and 11.
                    A1 = Mid$(CmdID, 3, 1)
                    A2 = Mid$(CmdID, 4, 1)
                    TempCode = "0000"
                    If A1 > 0 Then Mid$(TempCode, 2, 1) = CStr(A1)
                    If A2 > 0 Then
                        If A2 < 7 Then XX = A2 + 6 Else XX = A2 + 2
                        Mid$(TempCode, 3, 1) = CStr(A2)
                    End If
            End Select

            If TempCode <> "" Then SetActsFromCode(TempCode)

            ' The ID is sent as seven digits. For example, 1135 is sent as "CC1135997".
            If Chat > 0 Then ChatSend("CC" & (Format((CmdID * 1000 + 997), "0000000")))
        End If
        ' This refresh runs for both the CP path and the standard path.
        ActCode = GetActCode(SquForm)
        ListCalls(0)
        CheckOuts(SquForm)
        SetActMark(0)
        Return True
    End Function

    ''' <summary>
    ''' Returns two four-digit command IDs joined together, or "0000" where there is none, built
    ''' from positions 2 to 4 of a code. For example, "1130" gives "11101193" and "1352" gives
    ''' "11920000".
    ''' </summary>
    Private Function GetIDFromActCode(ByVal ACode As String) As String

        Dim A1 As Integer = Mid(ACode, 2, 1)
        Dim A2 As Integer = Mid(ACode, 3, 1)
        Dim A3 As Integer = Mid(ACode, 4, 1)
        Dim NID As Integer
        Dim WrkAct As Integer
        Dim NActs As String = ""
        Dim YTag As Integer

        On Error GoTo MyErr
        WrkAct = 0

        ' Stage digits 3 and 4 (slots 15 and 16) are not part of the 11xx ID. They become the
        ' second ID instead.
        If A2 = 3 Or A2 = 4 Then
            YTag = A2
            A2 = 0
        End If

        ' For example, A1 = 3 and A2 = 5 give 1135. A code with both digits 0 still gives 1100,
        ' not "0000".
        NID = 1100 + (A1 * 10) + A2

        Select Case YTag
            Case 3
                WrkAct = 1193
            Case 4
                WrkAct = 1194
        End Select

        ' When the last digit is 1 and slot 15 or 16 is already set, both IDs are cleared. When
        ' the last digit is 2, the first ID is replaced by 1192.
        Select Case A3
            Case 1
                If WrkAct > 0 Then
                    WrkAct = 0
                    NID = 0
                Else
                    WrkAct = 1191
                End If
            Case 2
                NID = 1192
                WrkAct = 0
        End Select

        If NID = 0 Then
            NActs = "0000"
        Else
            NActs = NID
        End If
        If WrkAct = 0 Then
            NActs = NActs & "0000"
        Else
            NActs = NActs & WrkAct
        End If

        Return NActs

' Any error resumes at the statement after the one that failed.
MyErr:
        Resume Next
    End Function

    ''' <summary>
    ''' Returns the text of label "ALab" plus the id inside GrdActives, or "" when no such label
    ''' exists.
    ''' </summary>
    Public Function GetActName(id As Integer, FormID As Integer) As String
        On Error Resume Next
        Dim LabTemp As String
        ' On these forms, ids 5 and 6 have fixed names and no label is read.
        Select Case FormID
            Case 22, 23, 30, 31
                If id = 5 Then Return "TRLS"
                If id = 6 Then Return "LDS"
        End Select

        Dim ActLabel As Label = GrdActives.FindName("ALab" & CStr(id))
        If Not IsNothing(ActLabel) Then
            LabTemp = ActLabel.Content.ToString
            Return LabTemp
        Else
            LabTemp = ""
            Return LabTemp
        End If

    End Function


    ''' <summary>
    ''' Lists the label text of every active slot from 1 to 16 in slot order. Unlike AltGetActCode,
    ''' more than one slot per position can appear.
    ''' </summary>
    Private Function GetCrtActName() As String
        Dim RetStr As String = ""
        On Error Resume Next
        RetStr = ""
        If ActCol(1) = 2 Then RetStr = RetStr & AppLabelOne.Content.ToString & " "
        If ActCol(2) = 2 Then RetStr = RetStr & AppLabelTwo.Content.ToString & " "
        If ActCol(3) = 2 Then RetStr = RetStr & AppLabelThree.Content.ToString & " "
        If ActCol(4) = 2 Then RetStr = RetStr & AppLabelFour.Content.ToString & " "
        If ActCol(5) = 2 Then RetStr = RetStr & ActiveLabelOne.Content.ToString & " "
        If ActCol(6) = 2 Then RetStr = RetStr & ActiveLabelTwo.Content.ToString & " "
        If ActCol(7) = 2 Then RetStr = RetStr & AppLabelSeven.Content.ToString & " "
        If ActCol(8) = 2 Then RetStr = RetStr & AppLabelEight.Content.ToString & " "
        If ActCol(9) = 2 Then RetStr = RetStr & AppLabelNine.Content.ToString & " "
        If ActCol(10) = 2 Then RetStr = RetStr & AppLabelTen.Content.ToString & " "
        If ActCol(11) = 2 Then RetStr = RetStr & ActiveLabel11.Content.ToString & " "
        If ActCol(12) = 2 Then RetStr = RetStr & ActiveLabel12.Content.ToString & " "
        If ActCol(13) = 2 Then RetStr = RetStr & PrimaryLabel13.Content.ToString & " "
        If ActCol(14) = 2 Then RetStr = RetStr & PrimaryLabel14.Content.ToString & " "
        If ActCol(15) = 2 Then RetStr = RetStr & ActiveLabel15.Content.ToString & " "
        If ActCol(16) = 2 Then RetStr = RetStr & ActiveLabel16.Content.ToString & " "
        ' "ALL" is returned when no slot is active.
        If RetStr = "" Then RetStr = "ALL"
        Return Trim(RetStr)
    End Function

    ''' <summary>
    ''' Returns the spoken text for a call, prefixed with the actives, and the prefix is dropped
    ''' when it would repeat.
    ''' </summary>
    Private Function GetSpeak(CallID As Integer, FormID As Integer, Acts As String) As String
        Dim YActs As String = ""
        Dim CallText As String = ""
        Dim AID As Integer

        On Error Resume Next
        ' The ranges are checked in order, so 981–987 are read directly before the "> 920" case,
        ' which reads the entry ten places higher.
        Select Case CallID
            Case 0
                CallText = ""
            Case 981 To 987
                CallText &= CallArray(CallID).Spoken
            Case < 900
                CallText &= CallArray(CallID).Spoken
            Case 913
                CallText &= "Square Your Set"
            Case > 920
                CallText &= CallArray(CallID + 10).Spoken
            Case Else
                ' IDs from 900 to 920, other than 913, speak a return home that depends on the
                ' formation group: 2 gives circle, 3 gives promenade, and any other group gives
                ' plain home.
                Select Case HexMode
                    Case 0, 1
                        Select Case (GetFGroup(FormID, True))
                            Case 2
                                CallText &= "Circle Home."
                            Case 3
                                CallText &= "Promenade Home."
                            Case Else
                                CallText &= "Home."
                        End Select
                    Case Else
                        Select Case (GetFGroup(FormID, False))
                            Case 2
                                CallText &= "Circle Home."
                            Case 3
                                CallText &= "Promenade Home."
                            Case Else
                                CallText &= "Home."
                        End Select
                End Select


        End Select
        ' There is no prefix for empty acts, for acts equal to LastCode, or when HexMode is 0 or
        ' 1.
        Select Case Acts
            Case ""
                YActs = ""
            Case LastCode
                YActs = ""
            Case Else
                Select Case HexMode
                    Case 0, 1
                    Case Else
                        If CPMode Then
                            YActs = CPGetSpeakFromActs(Acts)
                        Else
                            ' Positions 2 and 3 are read as one number. For example, "1350" gives
                            ' 1135, and a last digit of 1 gives 1191.
                            AID = 1100 + CInt(Mid$(Acts, 2, 2))
                            If AID <> 1100 Then YActs &= CallArray(AID).Spoken & " "
                            AID = 1190 + CInt(Mid$(Acts, 4, 1))
                            If AID <> 1190 Then YActs = YActs & CallArray(AID).Spoken & " "
                            If YActs = "" Then YActs = "ALL "
                        End If
                        ' The same prefix is spoken only once until it changes, and LastSpeak
                        ' keeps the last one spoken.
                        If YActs <> LastSpeak Then
                            LastSpeak = YActs
                        Else
                            YActs = ""
                        End If
                End Select

        End Select
        GetSpeak = YActs & CallText

    End Function

    ''' <summary>
    ''' Returns the Tag of label "YActLab" plus the id in GrdFasr. If the label is missing, the
    ''' error is skipped and the function returns Nothing.
    ''' </summary>
    Public Function GetAsymName(id As Integer) As String
        On Error Resume Next
        Dim AsymLabel As Label = GrdFasr.FindName("YActLab" & CStr(id))
        Return AsymLabel.Tag.ToString
    End Function

    ''' <summary>
    ''' Acts here is three characters: primary, stage and last, without the leading SelArr digit.
    ''' For example, "350" names slots 3 and 11.
    ''' </summary>
    Public Function GetActNameFromCode(Acts As String, FormID As Integer, IsSwap As Boolean) As String
        Dim TText As String = ""
        Dim ANo As Integer
        On Error Resume Next
        ' A zero primary and a zero stage give "ALL" before the last digit is looked at.
        If Mid$(Acts, 1, 3) = "000" Then Return "ALL"
        ' With IsSwap set, primary 1 and primary 2 name each other's slots.
        ANo = Mid$(Acts, 1, 1) 'swap 1-2 if needed
        If ANo <> 0 Then
            Select Case ANo
                Case 1
                    If IsSwap Then
                        TText &= GetActName(2, FormID) & " "
                    Else
                        TText &= GetActName(ANo, FormID) & " "
                    End If
                Case 2
                    If IsSwap Then
                        TText &= GetActName(1, FormID) & " "
                    Else
                        TText &= GetActName(ANo, FormID) & " "
                    End If
                Case > 2
                    TText &= GetActName(ANo, FormID) & " "
            End Select
        End If
        ' The stage digit uses the same map as AltGetActCode's third position.
        ANo = Mid$(Acts, 2, 1)
        If ANo <> 0 Then
            Select Case ANo
                Case 1, 2, 5, 6
                    TText &= GetActName(ANo + 6, FormID) & " "
                Case 3, 4
                    TText &= GetActName(ANo + 12, FormID) & " "
                Case 7, 8
                    TText &= GetActName(ANo + 2, FormID) & " "
            End Select
        End If
        ' This maps 1 to slot 13 and 2 to slot 14.
        ANo = Mid$(Acts, 3, 1)
        If ANo <> 0 Then
            TText &= GetActName(ANo + 12, FormID) & " "
        End If
        Return UCase(Trim(TText))
    End Function


    ''' <summary>
    ''' Takes the ActivesToggle (ActCol) array and returns an active dancers string.
    ''' Takes the current CmdStr as input.
    ''' </summary>
    ''' <param name="CmdStr"></param>
    ''' <returns></returns>
    Public Function GetActiveDcrs(CmdStr As String) As String

        ' Atemp1(1..4) holds the values for the primary slot and Atemp1(5..8) holds the values for
        ' the stage slot. Index 0 is unused.
        Dim Atemp1(8) As Integer
        Dim XID, X1, X2, X3, X4, X5 As Integer
        Dim IsBlank As Boolean
        Dim IsSwap As Boolean = False

        On Error Resume Next
        ' A blank input is read as all four positions selected, and the result then becomes dancer
        ' names instead of digits.
        If CmdStr = "" Then
            IsBlank = True
            CmdStr = "1111"    'for easy parsing. This will not be retained.
        End If
        ' With the all-active toggle set, the four characters pass through unchanged.
        If ActCol(0) = 2 Then       'all active
            For X1 = 1 To 4
                Atemp1(X1) = Mid(CmdStr, X1, 1)
            Next
        Else
            'multiple actives. 0-4 and 5-8 must coincide
            For X1 = 1 To 6
                ' Only the first active slot from 1 to 6 is used. Its tag lists dancer numbers 1
                ' to 8.
                If ActCol(X1) = 2 Then
                    XID = X1
                    For X2 = 1 To Len(ActTag(XID))
                        X3 = Mid(ActTag(XID), X2, 1)
                        ' Dancers 5 to 8 share positions 1 to 4. For example, tag "15" selects
                        ' position 1 twice.
                        If X3 > 4 Then
                            X4 = X3 - 4
                        Else
                            X4 = X3
                        End If
                        Atemp1(X4) = Mid(CmdStr, X4, 1)
                    Next
                    ' If a stage slot from 7 to 12 is also active, its positions fill
                    ' Atemp1(5..8). Only the first such slot is used.
                    For X5 = 7 To 12
                        If ActCol(X5) = 2 Then
                            For X2 = 1 To Len(ActTag(X5))
                                X3 = Mid(ActTag(X5), X2, 1)
                                If X3 > 4 Then
                                    X4 = X3 - 4
                                Else
                                    X4 = X3
                                End If
                                Atemp1(X4 + 4) = Mid(CmdStr, X4, 1)
                            Next
                            For X2 = 1 To 4
                                ' A position is kept only when both slots give it the same value.
                                ' False stores 0, which clears the position.
                                If Atemp1(X2) <> Atemp1(X2 + 4) Then Atemp1(X2) = False  'isolate the true common modes
                            Next
                            Exit For
                        End If
                    Next
                    GoTo ActsFound
                End If
            Next
            'no actives so far. Perhaps LALA in there
            For X1 = 7 To 12
                ' With no primary slot active, the first active stage slot from 7 to 12 selects
                ' the positions on its own.
                If ActCol(X1) = 2 Then
                    For X2 = 1 To Len(ActTag(X1))
                        X3 = Mid(ActTag(X1), X2, 1)
                        If X3 > 4 Then
                            X4 = X3 - 4
                        Else
                            X4 = X3
                        End If
                        Atemp1(X4) = Mid(CmdStr, X4, 1)
                    Next
                    GoTo ActsFound
                End If
            Next
            ' No active slot at all gives an empty result.
            Return ""
        End If
ActsFound:
        CmdStr = ""
        ' For blank input, each selected position adds both of its dancers. For example, tag "15"
        ' gives ExDancer(1) followed by ExDancer(5).
        If IsBlank = True Then
            For X3 = 1 To 4
                If Atemp1(X3) = 1 Then CmdStr = CmdStr & ExDancer(X3) & ExDancer(X3 + 4)
            Next
        Else
            ' Otherwise the result has four digits with 0 in unselected positions. For example,
            ' "1234" with tag "26" gives "0200".
            For X3 = 1 To 4
                CmdStr = CmdStr & Atemp1(X3)
            Next
        End If
        Return CmdStr

    End Function

End Class
