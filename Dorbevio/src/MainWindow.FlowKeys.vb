' Builds the frame buffer and the key, hand and mac strings used when one call flows into the
' next. FlowSetCalls drives it: it moves the previous call's tail frames into the new dancer
' order, loads the new call's head, remaps the end keys, hands and macs, and gets start keys from
' FlowGetKeys. It then sets FlowCol by comparing those keys with FlowKeys, and stores this call's
' tail and end state for the next call. FlowGetKeys and FlowGetHands turn a call's Flow string
' into per-position four-slot strings. Label and monitor routines run through the window
' dispatcher unless FlowCheck is set.
Imports System.Windows.Threading
Imports SharpGL
Imports System.ComponentModel
Imports System.Data.OleDb
Imports System.IO
Imports System.Media
Imports System.Speech.Synthesis
Imports System.Speech.Synthesis.TtsEngine
Imports System.Windows.Forms

Partial Public Class MainWindow
    Inherits System.Windows.Window
    '****************************************************************************************************************************************************
    '               FLOW VARIABLE DEFINITIONS
    '****************************************************************************************************************************************************

    Private Sub FlowSetCalls(ByVal RStr As String)
        Dim frame As Integer
        Dim freePath As Boolean
        Dim slot, dancer As Integer
        Dim hands As String
        Dim idx As Integer
        Dim codes As String
        Dim macs(4) As String
        codes = ""
        hands = ""
        freePath = True
        ' Any runtime error from here on, such as an index outside FlowFrames, skips that
        ' statement and carries on, so partial results are possible.
        On Error Resume Next
        Select Case FlowCall2
            Case 5, 171
                For idx = 1 To 4
                    FlowOver(idx) = 0
                Next
                ' The same pattern recurs below: when FlowCheck is False the routine is marshalled
                ' onto the window's dispatcher, otherwise it is called directly.
                If Not FlowCheck Then
                    Me.Dispatcher.Invoke(New ExDelegate(AddressOf FlowOverOff))
                Else
                    FlowOverOff()
                End If
        End Select
        ' Block 0-8 takes the previous call's tail, which the end of this method stored in frames
        ' 18-26.
        FlowClear(0)
        For frame = 0 To 8
            For idx = 1 To 8
                For dancer = 1 To 8
                    ' Re-indexes by dancer: if ExDancer(3) equals FlowDancer(5), old slot 5 lands
                    ' in new slot 3, so both halves of the buffer share the new call's dancer
                    ' order.
                    If FlowDancer(dancer) = ExDancer(idx) Then
                        FlowFrames(frame, idx, 0) = FlowFrames(frame + 18, dancer, 0)
                        FlowFrames(frame, idx, 1) = FlowFrames(frame + 18, dancer, 1)
                        FlowFrames(frame, idx, 2) = FlowFrames(frame + 18, dancer, 2)
                        Exit For
                    End If
                Next
            Next
        Next
        FlowClear(9)
        slot = 8
        ' Caps the copy at nine frames (0-8). A call with CallLen 3 fills only frames 9-12.
        If CallLen < 8 Then
            slot = CallLen
        End If
        For frame = 0 To slot
            For idx = 1 To 8
                FlowFrames(frame + 9, idx, 0) = ExFrames(frame, idx, 0)
                FlowFrames(frame + 9, idx, 1) = ExFrames(frame, idx, 1)
                FlowFrames(frame + 9, idx, 2) = ExFrames(frame, idx, 2)
            Next
        Next
        ' Walks backwards so that a -1 gap copies the nearest later frame already filled. Frame 8
        ' is the anchor and is not itself filled.
        For frame = 7 To 0 Step -1
            For idx = 1 To 8
                If FlowFrames(frame, idx, 0) = -1 Then
                    FlowFrames(frame, idx, 0) = FlowFrames(frame + 1, idx, 0)
                    FlowFrames(frame, idx, 1) = FlowFrames(frame + 1, idx, 1)
                    FlowFrames(frame, idx, 2) = FlowFrames(frame + 1, idx, 2)
                End If
            Next
        Next
        ' Forward fill for the new call's head: a -1 at frame 13 takes frame 12, which may itself
        ' have just been filled, so the last real frame is repeated to 17. Frame 9 is the anchor.
        For frame = 10 To 17
            For idx = 1 To 8
                If FlowFrames(frame, idx, 0) = -1 Then
                    FlowFrames(frame, idx, 0) = FlowFrames(frame - 1, idx, 0)
                    FlowFrames(frame, idx, 1) = FlowFrames(frame - 1, idx, 1)
                    FlowFrames(frame, idx, 2) = FlowFrames(frame - 1, idx, 2)
                End If
            Next
        Next
        ' Last call's end keys become the "from" keys and are remapped to the new order. Indexes
        ' 5-8 fold onto 1-4: dancer 2 found at ExDancer(7) gives slot 3, so chars 5-6 of codes
        ' take chars 3-4 of FlowCode1. Unmatched slots stay "NN".
        FlowCode1 = FlowCode2
        codes = "NNNNNNNN"
        For dancer = 1 To 4
            For idx = 1 To 8
                If FlowDancer(dancer) = ExDancer(idx) Then
                    slot = idx
                    If slot > 4 Then
                        slot = slot - 4
                    End If
                    Mid(codes, slot * 2 - 1, 2) = Mid(FlowCode1, dancer * 2 - 1, 2)
                    Exit For
                End If
            Next
        Next
        FlowCode1 = codes
        ' Same fold for hands, one char per slot. Unmatched slots stay "0".
        hands = "0000"
        For dancer = 1 To 4
            For idx = 1 To 8
                If FlowDancer(dancer) = ExDancer(idx) Then
                    slot = idx
                    If slot > 4 Then
                        slot = slot - 4
                    End If
                    Mid(hands, slot, 1) = Mid(FlowHands1, dancer, 1)
                    Exit For
                End If
            Next
        Next
        FlowHands1 = hands
        ' Hands for the new call's start come from Flow chars 1-2.
        FlowHands2 = FlowGetHands(Mid(CallArray(FlowCall2).Flow, 1, 2), SquForm)
        ' Snapshot first, because FlowMacs1 is overwritten in place while being read. Only element
        ' 0 is reset, so unmatched elements 1-4 keep their old values.
        For idx = 0 To 4
            macs(idx) = FlowMacs1(idx)
        Next
        FlowMacs1(0) = "0000"
        For dancer = 1 To 4
            For idx = 1 To 8
                If FlowDancer(dancer) = ExDancer(idx) Then
                    slot = idx
                    If slot > 4 Then
                        slot = slot - 4
                    End If
                    FlowMacs1(slot) = macs(dancer)
                    Mid(FlowMacs1(0), slot, 1) = Mid(macs(0), dancer, 1)
                    Exit For
                End If
            Next
        Next
        ' An empty RStr derives the start keys (md 0) from the call's Flow. Any other RStr is
        ' used verbatim as the eight-char key string.
        Select Case RStr
            Case ""
                ' The mark is set before FlowGetKeys, which masks its result with FlowActMark.
                SetActMark(1)
                FlowCode2 = FlowGetKeys(FlowCall2, 0)
            Case Else
                FlowCode2 = RStr
        End Select
        ' Steps through the four two-char key pairs. The path is blocked if any position holds a
        ' key other than "NA" in both the new keys and the previous FlowKeys. FlowKeys is compared
        ' before it is overwritten below.
        For dancer = 1 To 7 Step 2
            If Mid(FlowCode2, dancer, 2) <> "NA" Then
                If Mid(FlowKeys, dancer, 2) <> "NA" Then
                    freePath = False
                    Exit For
                End If
            End If
        Next
        FlowKeys = FlowCode2
        ' Msg is assigned before each FlowMonitor call, as "F" plus eight from-key chars plus
        ' eight to-key chars.
        Msg = "F" & FlowCode1 & FlowCode2
        If Not FlowCheck Then
            Me.Dispatcher.Invoke(New ExDelegate(AddressOf FlowMonitor))
        Else
            FlowMonitor()
        End If
        If freePath Then
            FlowCol = 1
            For dancer = 1 To 4
                FlowOver(dancer) = 0
            Next
            If Not FlowCheck Then
                Me.Dispatcher.Invoke(New ExDelegate(AddressOf FlowOverOff))
            Else
                FlowOverOff()
            End If
            FlowHandFlag = False
            If Not FlowCheck Then
                Me.Dispatcher.Invoke(New ExDelegate(AddressOf FlowSetLab))
            Else
                FlowSetLab()
            End If
        Else
            FlowHandFlag = False
            ' Result codes handled here: 111 resets to 1 with a RED message, 11 resets to 1 and
            ' prefixes "C" to the message already built, and a negative value is made positive
            ' with dashes in place of the to-keys. Any other value, including 0, is kept as
            ' FlowCol.
            FlowCol = FlowKeyCheck()
            Select Case FlowCol
                Case 111
                    FlowCol = 1
                    Msg = "F" & FlowCode1 & "---RED---"
                    If Not FlowCheck Then
                        Me.Dispatcher.Invoke(New ExDelegate(AddressOf FlowMonitor))
                    Else
                        FlowMonitor()
                    End If
                Case 11
                    FlowCol = 1
                    Msg = "C" & Msg
                    If Not FlowCheck Then
                        Me.Dispatcher.Invoke(New ExDelegate(AddressOf FlowMonitor))
                    Else
                        FlowMonitor()
                    End If
                Case Is < 0
                    FlowCol = FlowCol * -1
                    Msg = "F" & FlowCode1 & "--------"
                    If Not FlowCheck Then
                        Me.Dispatcher.Invoke(New ExDelegate(AddressOf FlowMonitor))
                    Else
                        FlowMonitor()
                    End If
            End Select
            If Not FlowCheck Then
                Me.Dispatcher.Invoke(New ExDelegate(AddressOf FlowSetLab))
            Else
                FlowSetLab()
            End If
        End If
        ' Stores this call's tail for the next call's frames 0-8.
        FlowClear(18)
        frame = 27
        slot = 8
        If CallLen < 8 Then
            slot = CallLen
        End If
        ' Copies slot+1 frames, newest first. With CallLen 12, ExFrames 12 down to 4 fill frames
        ' 26 down to 18. With CallLen 5, ExFrames 5 to 0 fill 26 to 21, leaving 18-20 as FlowClear
        ' left them.
        For dancer = CallLen To CallLen - slot Step -1
            frame = frame - 1
            For idx = 1 To 8
                FlowFrames(frame, idx, 0) = ExFrames(dancer, idx, 0)
                FlowFrames(frame, idx, 1) = ExFrames(dancer, idx, 1)
                FlowFrames(frame, idx, 2) = ExFrames(dancer, idx, 2)
            Next
        Next
        ' From here on the Flow state matches this call's end, ready to be remapped on the next
        ' call.
        For idx = 1 To 8
            FlowDancer(idx) = ExDancer(idx)
        Next
        For idx = 0 To 4
            FlowMacs1(idx) = FlowMacs2(idx)
        Next
        FlowActs = ActCode
        SetActMark(1)
        ' This is the end-of-call state for the next transition: md 4 takes the end half of the
        ' key codes and chars 3-4 of Flow give the hands. A supplied RStr carries no hand codes,
        ' so hands reset to "0000".
        Select Case RStr
            Case ""
                FlowCode2 = FlowGetKeys(FlowCall2, 4)
                FlowHands1 = FlowGetHands(Mid(CallArray(FlowCall2).Flow, 3, 2), SquForm)
            Case Else
                FlowCode2 = RStr
                FlowHands1 = "0000"
        End Select
        ' Hand positions whose mark is not "1" are cleared, so inactive dancers carry no hand
        ' code.
        For idx = 1 To 4
            If Mid(FlowActMark, idx, 1) <> "1" Then
                Mid(FlowHands1, idx, 1) = "0"
            End If
        Next
        FlowCallLen = CallLen
    End Sub

    ''' <summary>
    ''' Returns eight chars, four two-char keys, with "NA" where no key applies. Returns "" for a
    ''' Flow tail shorter than 2 chars and "********" for an unexpected length. md 0 gives the start
    ''' half and md 4 the end half.
    ''' </summary>
    Private Function FlowGetKeys(ByVal CallID As Integer, ByVal md As Integer) As String
        Dim spare, acts1, acts2 As String
        Dim idx As Integer
        Dim keyCodes, handCode, key1, key2 As String
        FlowGetKeys = ""
        spare = ""
        ' handCode is not used afterwards.
        handCode = Mid(CallArray(CallID).Flow, 1, 2)
        keyCodes = Mid(CallArray(CallID).Flow, 6)
        acts1 = ""
        acts2 = ""
        key1 = ""
        key2 = ""
        On Error Resume Next
        ' Fixed key strings override Flow for certain form and call pairs. These tests use
        ' FlowCall2, not CallID.
        Select Case Format(SquForm, "000") & Format(FlowCall2, "000")
            Case "022036"
                keyCodes = "30F+40NN30F+40B+"
        End Select
        Select Case FlowCall2
            Case 80, 562
                If SquForm = 25 Or SquForm = 5 Then
                    keyCodes = "30B+40F+30B+40F+"
                End If
        End Select
        Select Case Len(keyCodes)
            Case Is < 2
                Return ""
            ' Four chars give one act/key pair used for both. Eight chars give two pairs, and md 0
            ' or 4 picks chars 1-4 or 5-8.
            Case 4
                acts1 = Mid(keyCodes, 1, 2)
                acts2 = acts1
                key1 = Mid(keyCodes, 3, 2)
                key2 = key1
            Case 8
                acts1 = Mid(keyCodes, 1 + md, 2)
                acts2 = acts1
                key1 = Mid(keyCodes, 3 + md, 2)
                key2 = key1
            ' Sixteen chars give two pairs per half. For "30F+40NN30F+40B+" with md 4: acts1 "30",
            ' key1 "F+", acts2 "40", key2 "B+".
            Case 16
                acts1 = Mid(keyCodes, 1 + md * 2, 2)
                key1 = Mid(keyCodes, 3 + md * 2, 2)
                acts2 = Mid(keyCodes, 5 + md * 2, 2)
                key2 = Mid(keyCodes, 7 + md * 2, 2)
            Case Else
                Return "********"
        End Select
        acts1 = FlowGetActIDs(acts1)
        acts2 = FlowGetActIDs(acts2)
        FlowGetKeys = "NANANANA"
        ' key2 is written after key1, so it wins where both act masks are "1".
        For idx = 1 To 4
            If Mid(acts1, idx, 1) = "1" Then
                Mid(FlowGetKeys, idx * 2 - 1, 2) = key1
            End If
            If Mid(acts2, idx, 1) = "1" Then
                Mid(FlowGetKeys, idx * 2 - 1, 2) = key2
            End If
        Next
    End Function

    ''' <summary>
    ''' Turns a two-digit act code into a four-char position mask. Both digits 0, or a lookup that
    ''' returns nothing, gives "1111". The result is then masked by FlowActMark.
    ''' </summary>
    Private Function FlowGetActIDs(ByVal acts As String) As String
        Dim pos As Integer
        Dim actives1 As String = ""
        Dim actives2 As String = ""
        Dim idx As Integer
        FlowGetActIDs = "0000"
        On Error Resume Next
        Dim act1, act2 As Integer
        ' In forms 25 and 5, when ActCode's second char is "3", second digits 7 and 8 are swapped.
        ' FlowGetHands swaps the matching hand letter groups.
        If SquForm = 25 Or SquForm = 5 Then
            If Mid(ActCode, 2, 1) = "3" Then
                Select Case Mid(acts, 2, 1)
                    Case "7"
                        Mid(acts, 2, 1) = "8"
                    Case "8"
                        Mid(acts, 2, 1) = "7"
                End Select
            End If
        End If
        ' A non-digit char makes CInt fail; the assignment is skipped and the value stays 0.
        act1 = CInt(Mid(acts, 1, 1))
        act2 = CInt(Mid(acts, 2, 1))
        If act1 = 0 And act2 = 0 Then
            FlowGetActIDs = "1111"
        End If
        If act1 > 0 Then
            ' The first digit picks lookup index 8+digit, so "30" uses index 11. Each char
            ' returned is a digit position to mark.
            actives1 = GetIndexOfActives(SquForm, 8 + act1)
            If Len(actives1) > 0 Then
                For idx = 1 To Len(actives1)
                    pos = CInt(Mid(actives1, idx, 1))
                    Mid(FlowGetActIDs, pos, 1) = "1"
                Next
            Else
                FlowGetActIDs = "1111"
            End If
        End If
        If act2 > 0 Then
            ' Second digits 1 and 2 map to indexes 15 and 16, and 7 and 8 to indexes 17 and 18.
            Select Case act2
                Case 1, 2
                    pos = act2 + 14
                Case 7, 8
                    pos = act2 + 10
            End Select
            actives2 = GetIndexOfActives(SquForm, pos)
            If Len(actives2) > 0 Then
                For idx = 1 To Len(actives2)
                    pos = CInt(Mid(actives2, idx, 1))
                    Mid(FlowGetActIDs, pos, 1) = "1"
                Next
            Else
                FlowGetActIDs = "1111"
            End If
        End If
        For idx = 1 To 4
            If Mid(FlowGetActIDs, idx, 1) = "1" And Not Mid(FlowActMark, idx, 1) = "1" Then
                Mid(FlowGetActIDs, idx, 1) = "0"
            End If
        Next
    End Function

    ''' <summary>
    ''' Turns a two-letter hand code into four per-position hand chars, defaulting to "0". The
    ''' second letter overwrites positions the first already set.
    ''' </summary>
    Private Function FlowGetHands(ByVal code As String, ByVal FormID As Integer) As String
        Dim actives As String
        Dim pos, idx As Integer
        Dim letter As String = ""
        Dim num As Integer
        Dim hands As String = ""
        actives = ""
        FlowGetHands = "0000"
        On Error Resume Next
        ' Swaps Q/T and R/U, moving a letter between the index-17 and index-18 groups below. This
        ' tests SquForm, not FormID.
        If SquForm = 25 Or SquForm = 5 Then
            If Mid(ActCode, 2, 1) = "3" Then
                Select Case Mid(code, 1, 1)
                    Case "Q"
                        Mid(code, 1, 1) = "T"
                    Case "T"
                        Mid(code, 1, 1) = "Q"
                    Case "R"
                        Mid(code, 1, 1) = "U"
                    Case "U"
                        Mid(code, 1, 1) = "R"
                End Select
                Select Case Mid(code, 2, 1)
                    Case "Q"
                        Mid(code, 2, 1) = "T"
                    Case "T"
                        Mid(code, 2, 1) = "Q"
                    Case "R"
                        Mid(code, 2, 1) = "U"
                    Case "U"
                        Mid(code, 2, 1) = "R"
                End Select
            End If
        End If
        ' Each letter gets a hand value: the first letter of each triple gives "0", the third
        ' gives "2", and others give "1". X and Y depend on FormID and the index-38 lookup.
        For idx = 1 To 2
            letter = Mid(code, idx, 1)
            Select Case letter
                Case "A", "D", "G", "J", "M", "P", "S"
                    hands &= "0"
                Case "C", "F", "I", "L", "O", "R", "U"
                    hands &= "2"
                Case "X", "Y"
                    num = CInt(GetIndexOfActives(FormID, 38))
                    If FormID = 26 Or FormID = 28 Or num = 32 Or num = 58 Or num = 25 Or num = 67 Then
                        If letter = "X" Then
                            hands &= "2"
                        Else
                            hands &= "1"
                        End If
                    ElseIf FormID = 27 Or FormID = 29 Or num = 42 Or num = 59 Then
                        If letter = "X" Then
                            hands &= "1"
                        Else
                            hands &= "2"
                        End If
                    Else
                        hands &= "1"
                    End If
                Case Else
                    hands &= "1"
            End Select
        Next
        For idx = 1 To 2
            letter = Mid(code, idx, 1)
            actives = ""
            Select Case letter
                ' A-C covers all dancers: hands "02" returns "0202" at once, discarding anything
                ' the first letter set.
                Case "A", "B", "C"
                    Return hands & hands
                Case "D", "E", "F"
                    For num = 1 To 4
                        ' CInt rounds the tens: ExDancer 12 gives 1 and 21 gives 2. Only ExDancer
                        ' 1-4 are checked.
                        If CInt(ExDancer(num) / 10) = 1 Then
                            Mid(FlowGetHands, num, 1) = Mid(hands, idx, 1)
                        End If
                    Next
                Case "G", "H", "I"
                    For num = 1 To 4
                        If CInt(ExDancer(num) / 10) = 2 Then
                            Mid(FlowGetHands, num, 1) = Mid(hands, idx, 1)
                        End If
                    Next
                ' The remaining groups take their positions from the form lookup. Indexes 11 and
                ' 12 match first act digits 3 and 4, and 17 and 18 match second digits 7 and 8.
                Case "J", "K", "L", "X"
                    actives = GetIndexOfActives(FormID, 11)
                Case "M", "N", "O", "Y"
                    actives = GetIndexOfActives(FormID, 12)
                Case "P", "Q", "R"
                    actives = GetIndexOfActives(FormID, 17)
                Case "S", "T", "U"
                    actives = GetIndexOfActives(FormID, 18)
            End Select
            ' For code "FJ", hands is "20": positions in the F group get "2", then the index-11
            ' positions get "0".
            If actives <> "" Then
                For pos = 1 To Len(actives)
                    Mid(FlowGetHands, CInt(Mid(actives, pos, 1)), 1) = Mid(hands, idx, 1)
                Next
            End If
        Next
    End Function
End Class
