' Turns dancers' movement across two successive calls into two-character flow codes and judges
' whether a change of code is acceptable. FlowAnalyze builds one eight-character key per phase
' from FlowCode1 and FlowCode2. Any twirl code ("*" or "T") is resolved through FlowMacsCheck or
' from frame samples in FlowFrames. It then stores "K" plus both keys in Msg and runs FlowMonitor.
' FlowRule takes one dancer's pair of codes and returns 1 to accept or 5 after adding a message to
' TxtMsg. Both methods run under On Error Resume Next, so a failing statement is skipped rather
' than raised.
Imports SharpGL.SceneGraph.Primitives
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media.Animation
Imports Microsoft.Win32
Imports System.Windows.Threading

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Returns 1 when a move from code key1 to key2 for dancer slot i passes. Otherwise it appends
    ''' a description to TxtMsg and returns 5. The first character of each code is F, B or S, and
    ''' the second is the direction letter again, "+", "-", "*" or "N".
    ''' </summary>
    Private Function FlowRule(ByVal key1 As String, ByVal key2 As String, ByVal i As Integer) As Integer
        Dim guidelin, pivotarc As String
        pivotarc = ""
        'manual default NN condition (no return to #1), else manual changes   
        On Error Resume Next
        ' NN or NA in either position accepts at once, before any rule table; in FlowAnalyze, NN
        ' is the code for no turn and no net x or y movement.
        If key1 = "NN" Or key1 = "NA" Then
            Return 1
        Else
            If key2 = "NN" Or key2 = "NA" Then Return 1
        End If
'rule 1 - reversals( no turn): FF, F-, F+, FF
'            B-, B+, BB                0
        Select Case key1 & key2
            ' Both codes are joined into one four-character key so a single Select can match the
            ' pair; for example, key1 "F-" with key2 "S-" gives "F-S-", which rule 1 accepts.
            Case "FFFF", "FFF-", "FFF+", "FFS-", "FFS+", "FFF*", "FFS*"
                 Return 1
            Case "F-FF", "F-F-", "F-S-"
                Return 1
            Case "F+FF", "F+F+", "F+S+"
                Return 1
            Case "BBBB", "BBB+", "BBB-", "BBS-", "BBS+", "BBB*", "BBS*"
                Return 1
            Case "B+BB", "B+B+", "B+S-"
                Return 1
            Case "B-BB", "B-B-", "B-S+"
                Return 1
            Case "S-FF", "S-F+", "S-BB", "S-B-", "S-S-"
                Return 1
            Case "S+FF", "S+F-", "S+BB", "S+B+", "S+S+"
                Return 1

                'rule 2 erroneous, (no return to #1): F*FF, B*BB, S*FF, S*BB, B+FF, B-FF, B*FF, F-S+, F+S-, B-S-, B+S+
            Case "F*FF", "B*BB", "S*FF", "S*BB", "B+FF", "B-FF", "B*FF", "F-S+", "F+S-", "B-S-", "B+S+"
                Return 1

                'rule 3 (with and w/o pivot)
                'refine process (exit w/o pivot call) keys = xx0   
            Case "FFFN", "F+FN", "F-FN", "F*FN", "B+FN", "B-FN", "S+FN", "S-FN"
                Return 1
        End Select
        'revise keys or remove call process xx?              
        If Mid(key1, 1, 1) = "F" Then          'garbage check
            pivotarc = FlowPivots()
            ' Example: key1 "F+", key2 "F-" matches no table above; with pivot character "+" it
            ' returns 1, while with any other character it falls through and reports a reverse of
            ' arc.
            Select Case Mid(pivotarc, i, 1)
                Case "Y"  'backup rule
                    If Mid(key2, 1, 1) = "F" Then Return 1
                Case "+"
                    If key2 = "F-" Then Return 1
                Case "-"
                    If key2 = "F+" Then Return 1
            End Select
        End If
        'other error codes - change y   
        guidelin = GetDancer(ExDancer(i)) & ": "
        Select Case key1
            Case "FF", "BB"
                guidelin = guidelin & "reverse of direction forward or back"
            Case "F-", "F+", "B-", "B+"
                guidelin = guidelin & "reverse of arc cw or ccw"
            Case Else
                guidelin = guidelin & "abrupt change of arc or direction"
        End Select
        ' Messages build up in TxtMsg, each followed by a space; this method never clears it.
        TxtMsg = TxtMsg & guidelin & " "
        Return 5
    End Function
''' <summary>
''' Runs two passes: the first uses FlowCode1 with FlowCallLen frames, the second FlowCode2 with
''' CallLen frames. The return value is both padded keys joined, without the leading "K".
''' </summary>
Private Function FlowAnalyze() As String
    'called by flowupdate before flowfill
    'analyze flow using dancers current x,y positions
    'check for stopped or reversed movement
    'update global msg array with direction change  and realative arc length codes

    Dim altkey1, key1, key2, flowmsg, twirlkey As String
    Dim a, i, j, k As Integer
    Dim yspan, keyx, keydirec, cw As String
    Dim turncw As Integer
    Dim tplen As Integer = 8
    Dim colresult(8), rowresult(8), directresult(8) As Integer

    key1 = ""
    twirlkey = ""
    cw = ""
    keyx = ""
    keydirec = ""
    yspan = ""
    altkey1 = "" : key2 = "" : flowmsg = ""

    Dim key As Boolean = False
    On Error Resume Next


    ' a sets how many frames the current pass samples; it is reset to CallLen before the second
    ' pass.
    a = FlowCallLen
    ' key is False on the first pass and True on the second; the loop exits after the second pass
    ' builds its key.
    Do
        If key = False Then
            key1 = FlowCode1
        Else
            key1 = FlowCode2
        End If
        ' When no character is "*" or "T", j ends at 9 and the whole key is copied unchanged.
        For j = 1 To 8   'exit if effective call length unchanged 
            If Mid(key1, j, 1) = "*" Or Mid(key1, j, 1) = "T" Then Exit For
        Next

        If j > 8 Then
            key2 = key1
        Else
            'else check for dancers changes
            'colresult, rowresult = rel change in twirling dancers  posn
            'directresult = rel change in twirling dancers direction
            For k = 0 To 8
                colresult(k) = 0
                rowresult(k) = 0
                directresult(k) = 0
            Next
            For i = 1 To 4
                ' Dancer i owns characters 2i-1 and 2i of the key; for example, i = 3 reads
                ' characters 5 and 6.
                altkey1 = Mid(key1, i * 2 - 1, 2)
                If Mid(altkey1, 1, 1) <> "*" And Mid(altkey1, 2, 1) <> "*" And Mid(altkey1, 2, 1) <> "T" Then
                    key2 = key2 & altkey1
                Else
                    'twirl code  ex. "F*0","F*-","F*+"
                    twirlkey = Mid(key1, i * 2 - 1, 2)
                    ' FlowMacsCheck may resolve the twirl directly; "**" means it did not, and the
                    ' code is then derived from frame samples.
                    altkey1 = FlowMacsCheck(key, i, twirlkey)   'experimental-fix for error with f/b twirl before/after cpc with init comp
                    If altkey1 <> "**" Then
                        ' A resolved "FT" is kept only as "F+" or "F-"; any other result becomes
                        ' "FF".
                        If twirlkey = "FT" Then
                            If altkey1 <> "F+" And altkey1 <> "F-" Then altkey1 = "FF"
                        End If
                        key2 = key2 & altkey1
                    Else
                        altkey1 = "**"
                        k = -1
                        ' The sample window is capped at 8 frame steps, which gives tplen + 1
                        ' samples.
                        If a < 8 Then tplen = a Else tplen = 8

                        'load rel twirl dancers posn data into array
                        Dim tpdancer As Integer
                        tpdancer = ExDancer(i)

                        Select Case key
                            Case False
                                ' Pass 1 reads the last frames of the first call (8 - tplen to 8),
                                ' and pass 2 reads from frame 9 onward; with tplen 8 these are
                                ' frames 0–8 and 9–17. Positions are offset by 300.
                                For j = (8 - tplen) To 8
                                    k = k + 1
                                    colresult(k) = FlowFrames(j, i, 0) + 300
                                    rowresult(k) = FlowFrames(j, i, 1) + 300
                                    directresult(k) = FlowFrames(j, i, 2)
                                Next
                            Case True
                                For j = 9 To (tplen + 9)
                                    k = k + 1
                                    colresult(k) = FlowFrames(j, i, 0) + 300
                                    rowresult(k) = FlowFrames(j, i, 1) + 300
                                    directresult(k) = FlowFrames(j, i, 2)
                                Next
                        End Select

                        ' legacy check necessary for imported twirl code segment - check case:yes        
                        If directresult(0) <> 0 Then
                            Dim tp2deg As Double
                            turncw = 32 - directresult(0)
                            tp2deg = Math.PI / (16 / turncw)
                            For j = 0 To tplen
                                colresult(j) = colresult(j) - 2500
                                rowresult(j) = 2500 - rowresult(j)
                                ' k keeps the unrotated column, because colresult(j) is
                                ' overwritten before rowresult(j) is computed; results are stored
                                ' as Integers and so are rounded.
                                k = colresult(j)
                                colresult(j) = colresult(j) * Math.Cos(tp2deg) - rowresult(j) * Math.Sin(tp2deg)
                                rowresult(j) = rowresult(j) * Math.Cos(tp2deg) + k * Math.Sin(tp2deg)
                                colresult(j) = colresult(j) + 2500
                                rowresult(j) = 2500 - rowresult(j)
                                directresult(j) = directresult(j) + turncw
                                If directresult(j) > 31 Then directresult(j) = directresult(j) - 32

                            Next
                        End If

                        'determine cw or ccw 
                        Dim sumdirec As Integer = 0
                        cw = "0"
                        For j = 1 To tplen
                            ' Differences beyond ±15 are taken the short way round; going from 31
                            ' to 1 gives -30, which becomes 2. The sign of the summed signs gives
                            ' cw "+", "-" or "0".
                            k = directresult(j) - directresult(j - 1)
                            If k > 15 Then
                                k = (32 - k) * -1
                            Else
                                If k < -15 Then k = 32 + k
                            End If
                            sumdirec = sumdirec + Math.Sign(k)
                        Next
                        Select Case sumdirec
                            Case Is < 0
                                cw = "-"
                            Case Is > 0
                                cw = "+"
                        End Select

                        'determine x movement
                        sumdirec = 0
                        keyx = "0"
                        For j = 1 To tplen
                            ' The sum telescopes to colresult(tplen) - colresult(0), so only the
                            ' sign of the net column change sets keyx.
                            sumdirec = sumdirec + colresult(j) - colresult(j - 1)
                        Next
                        Select Case sumdirec
                            Case Is < 0
                                keyx = "-"
                            Case Is > 0
                                keyx = "+"
                        End Select

                        'determine y movement
                        If Math.Abs(rowresult(4) - rowresult(0)) / (Math.Abs(colresult(4) - colresult(0))) < 1 Then
                            yspan = "H"
                        Else
                            yspan = "V"
                        End If
                        sumdirec = 0
                        turncw = 0
                        keydirec = "0"
                        For j = 1 To tplen
                            sumdirec = sumdirec + rowresult(j) - rowresult(j - 1)
                            k = directresult(j) - directresult(j - 1)
                            If k > 15 Then
                                k = (32 - k) * -1
                            Else
                                If k < -15 Then k = 32 + k
                            End If
                            turncw = turncw + Math.Sign(k)
                        Next
                        ' direction change - refine check case: no
                        ' turn cw or ccw

                        Select Case sumdirec
                            Case Is < 0
                                keydirec = "+"
                            Case Is > 0
                                keydirec = "-"
                        End Select
                        ' First guess based on the twirl letter; the following Select replaces it
                        ' whenever its three-character combination matches.
                        Select Case twirlkey
                            Case "F*"
                                If cw = "+" And keydirec = "+" Then altkey1 = "F+"
                                If cw = "-" And keydirec = "+" Then altkey1 = "F-"
                            Case "B*"
                                If cw = "+" And keydirec = "-" Then altkey1 = "B+"
                                If cw = "-" And keydirec = "-" Then altkey1 = "B-"
                            Case "S*"
                                If keyx = "-" Then altkey1 = "S-"
                                If keyx = "+" Then altkey1 = "S+"
                        End Select

                        ' The combination is cw, then x, then y; for example, "+-+" gives F+.
                        ' Combinations not listed keep the value from the step above, or "**".
                        Select Case cw & keyx & keydirec
                            Case "000"
                                altkey1 = "NN"
                            Case "00+"
                                altkey1 = "FF"
                            Case "00-"
                                altkey1 = "BB"
                            Case "0--"
                                If yspan = "H" Then altkey1 = "S-" Else altkey1 = "BB" '" or B-, B+ ???"
                            Case "0-+"
                                If yspan = "H" Then altkey1 = "S-" Else altkey1 = "FF" '"or F-, F+"
                            Case "0+-"
                                If yspan = "H" Then altkey1 = "S+" Else altkey1 = "BB" '" or B-, B+"
                            Case "0++"
                                If yspan = "H" Then altkey1 = "S+" Else altkey1 = "FF" '"or F-, F+"
                            Case "0+0"
                                altkey1 = "S+" '"or B+"
                            Case "0-0"
                                altkey1 = "S-" '"or B-"
                            Case "+-+"
                                altkey1 = "F+"
                            Case "-++"
                                altkey1 = "F-"
                            Case "---"
                                altkey1 = "B-"
                            Case "++-"
                                altkey1 = "B+"
                            Case "+++"
                                altkey1 = "S+"
                            Case "--+"
                                altkey1 = "S-"
                            Case "-+-"
                                altkey1 = "F-" '"or S+"
                            Case "+--"
                                altkey1 = "B+" '"or S-"
                            Case "-00", "-0+", "-0-", "-+0", "--0"
                                altkey1 = "F-"
                            Case "+00", "+0+", "+0-", "++0", "+-0"
                                altkey1 = "F+"
                        End Select
                        key2 = key2 & altkey1
                    End If
                End If
            Next
        End If
        ' Padding to 8 keeps the first key at fixed positions 2–9 of Msg, even when a slot added
        ' nothing.
        key2 = key2.PadRight(8)  'added fix
        If key = False Then
            ' The first pass's key is saved behind the "K" marker, and key2 is emptied for the
            ' second pass.
            flowmsg = "K" & key2    'save data as key #1
            key = True
            a = CallLen
            key2 = ""
        Else
            Exit Do
        End If
    Loop
    flowmsg = flowmsg & key2
    Msg = flowmsg
    If FlowCheck = False Then
        ' When FlowCheck is False, FlowMonitor runs through Dispatcher.Invoke; otherwise it is
        ' called directly on the current thread.
        Dispatcher.Invoke(New ExDelegate(AddressOf FlowMonitor))
    Else
        FlowMonitor()
    End If
    ' Mid from position 2 drops the "K" prefix.
    Return Mid(flowmsg, 2)
End Function

 End Class
