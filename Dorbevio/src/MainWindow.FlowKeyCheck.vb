' Judges whether the next call flows well from the current one, and looks up a four-character
' pivot string for the current formation. FlowKeyCheck reads shared window state: FlowCall1 and
' FlowCall2, their flow codes, hand and macro strings, SquForm, EndForm, LastForm and ActCode. It
' runs its checks in a fixed order: hard rejections, known call pairs, tight-formation warnings,
' flow macros, then the per-position FlowRule test, with FlowAnalyze as a fallback. Results come
' back through the Integer return and the shared TxtMsg, Msg and FlowHandFlag fields, so callers
' read those after the call.
Imports SharpGL
Imports SharpGL.SceneGraph
Imports SharpGL.SceneGraph.Primitives
Imports SharpGL.SceneGraph.Assets
Imports SharpGL.SceneGraph.Core
Imports SharpGL.SceneGraph.Lighting
Imports SharpGL.WPF
Imports System.Windows.Controls
Imports System.Data.SqlClient
Imports System.ComponentModel.BackgroundWorker
Imports System.Windows.Threading
Imports System.Speech
Imports System.Speech.Synthesis
Partial Public Class MainWindow
    Inherits System.Windows.Window

    'New Flow Logic

    ' Check flow of next call after current call.

    Private Function FlowKeyCheck() As Integer

        ' Any runtime error skips to the next line, so a failed step leaves its variable as it was
        ' and checking continues.
        On Error Resume Next

        Dim F As Integer, I As Integer, J As Integer, N As Integer, P As Integer
        Dim C1 As String, C2 As String, A1 As String, A2 As String, A3 As String, A4 As String, A9 As String
        Dim CC1 As String, Err2 As String

        C1 = FlowCode1 : C2 = FlowCode2

        ' This exit comes before TxtMsg and FlowHandFlag are reset, so both keep the values from
        ' the previous check.
        If C1 = "" Or C2 = "" Then Return 0

        ' A9 holds 16 characters: two per position for the first call in characters 1-8, then two
        ' per position for the second call in characters 9-16.
        A1 = "0000" : A2 = "0000" : A4 = "" : A9 = "NNNNNNNNNNNNNNNN" : Err2 = ""

        ' N stays 1 unless a tight-formation warning sets it to -3; the warning is reported only
        ' if no later check returns first.
        I = GetFGroup(SquForm, False) : N = 1
        TxtMsg = ""

        FlowHandFlag = False

        If FlowCall2 = 998 Then Return -1

        ' First, check for hand flags conflict

        For P = 1 To 4
            ' A conflict needs a non-"0" character at the same position in both hand strings; for
            ' example, "1020" and "1000" conflict at position 1.
            If Mid(FlowHands1, P, 1) <> "0" And Mid(FlowHands1, P, 1) = Mid(FlowHands2, P, 1) Then
                FlowHandFlag = True
                Exit For
            End If
        Next P

        ' If first call ends in reverse wave replace wave with box 

        If FlowCall1 = 46 Then
            ' These are the same formation and index sets as the wave-centre tests further down:
            ' 26, 28, 32 and 58 in one set, and 27, 29, 42 and 59 in the other.
            J = GetIndexOfActives(EndForm, 38)
            If EndForm = 26 Or EndForm = 28 Or J = 32 Or J = 58 Then FlowHandFlag = False
            If EndForm = 27 Or EndForm = 29 Or J = 42 Or J = 59 Then FlowHandFlag = False
        End If

        ' Check for "fire" command for endform as 10 dancer only.

        If I = 1 Or I = 2 Or SquForm = 5 Or SquForm = 25 Or SquForm = 64 Or SquForm = 65 Then
            ' LastForm's group is tested here, while the next block tests EndForm's group.
            Select Case GetFGroup(LastForm, False)
                Case 6, 9, 10
                    Return -1
            End Select
        End If

        Select Case I

            Case 1, 7

                Select Case GetFGroup(EndForm, False)
                    Case 6, 9, 10
                        Select Case FlowCall2
                            Case 46, 106, 66, 71, 72, 73, 74, 91, 176, 101, 117, 543, 150, 177, 470, 546, 207, 210, 228, 241, 285, 300
                                FlowHandFlag = False
                                Return -1
                        End Select
                End Select

        End Select

        ' Now check for cases that cannot happen due to existing limiting rules

        Select Case Format(FlowCall1, "000") & Format(FlowCall2, "000")
            ' The key is both call numbers padded to three digits, so FlowCall1=88 and
            ' FlowCall2=80 give "088080". A call number above 999 makes a longer key that matches
            ' none of these cases.
            Case "088080", "089080", "088076", "089076"
                Return 111
            Case "092080"
                ' Characters 2-4 of ActCode are "000", and the group of SquForm is 7.
                If Mid(ActCode, 2, 3) = "000" And I = 7 Then Return 111
            Case "024048", "309048", "024080", "309080", "024562", "105079", "046088", "106088", "046089", "106089"
                TxtMsg = "OK if timed carefully"
                Return -2
            Case "040089", "041088"
                TxtMsg = "awkward move"
                Return -4
        End Select

        Select Case FlowCall2

            Case 7, 8, 9, 172, 465, 499, 993, 1013

                Select Case FlowCall1

                    Case 42, 180, 35, 36, 37, 112
                        Return -1

                End Select

            Case 45, 333, 334, 335

                If FlowCall1 = 550 Then Return -1

            ' The range form also covers calls 362 through 367.
            Case 110, 115, 116, 362 To 367

                If FlowCall1 = 102 Or FlowCall1 = 103 Then
                    TxtMsg = "awkward move for orignal centers"
                    Return -4
                Else

                    J = GetIndexOfActives(SquForm, 38)

                    If SquForm = 26 Or SquForm = 28 Or J = 32 Or J = 58 Then
                        TxtMsg = "awkward move for centers of wave"
                        Return -4
                    End If

                End If

            Case 551 To 559

                J = GetIndexOfActives(SquForm, 38)

                If SquForm = 27 Or SquForm = 29 Or J = 42 Or J = 59 Then
                    TxtMsg = "awkward move for centers of wave"
                    Return -4
                End If

            Case 169, 170

                ' CInt rounds half to even; for example, a sweep of 169400 gives 169.4, which
                ' rounds to 169 and rejects call 169.
                If CInt(GetSweep() / 1000) = FlowCall2 Then
                    Return -1
                End If

        End Select

        Select Case SquForm
            Case 21, 22, 24, 67, 79, 80, 96, 118, 126
                ' The tight-formation test only records Err2 and N and does not return, so later
                ' checks can still override it with their own codes.
                If Mid(ActCode, 2, 1) = "3" And Not Mid(FlowActs, 2, 1) = "4" Then
                    Select Case FlowCall2
                        Case 3, 4, 5, 36, 37, 42, 57, 79, 85, 86, 109, 112, 171, 180, 184, 378, 386, 373, 433, 471, 538
                            Err2 = "not a good call for dancers in tight formation"
                            N = -3
                    End Select
                ElseIf Mid(ActCode, 2, 3) = "000" Then
                    Select Case FlowCall2
                        Case 57, 79, 184
                            Err2 = "not a good call for dancers in tight formation"
                            N = -3
                    End Select
                End If
        End Select

        ' Based on flow macros from previous call.

        For P = 1 To 4
            If FlowMacs1(P) <> "" And FlowMacs2(P) <> "" Then
                If Mid(FlowActMark, P, 1) = "1" Then
                    ' Only the digits 5 and 6 from the two macro strings are copied into A1 and A2
                    ' at the marked positions.
                    F = Mid(FlowMacs1(0), P, 1)
                    If F = 5 Or F = 6 Then Mid(A1, P, 1) = F
                    F = Mid(FlowMacs2(0), P, 1)
                    If F = 5 Or F = 6 Then Mid(A2, P, 1) = F
                End If
            End If
        Next P

        ' The macro path runs only when both calls have at least one 5 or 6 digit at a marked
        ' position.
        If A1 <> "0000" And A2 <> "0000" Then
            ' CC1 keeps the digit mask, because A1 is reused below for each position's result.
            CC1 = A1
            For P = 1 To 4
                If Mid(CC1, P, 1) <> "0" Then
                    A1 = FlowMacsCheck(False, P, "")
                    A2 = FlowMacsCheck(True, P, "")
                    ' For P=2, the first call's two-character result goes to characters 3-4 of A9
                    ' and the second call's to characters 11-12. Unchecked positions stay "NN".
                    Mid(A9, P * 2 - 1, 2) = A1
                    Mid(A9, P * 2 + 7, 2) = A2
                    ' A single position that does not give 1 abandons the macro path and falls
                    ' through to the general rules.
                    If FlowRule(A1, A2, P) <> 1 Then GoTo CheckRules
                End If
            Next P
            If N = 1 Then
                Msg = A9
                Return 11
            Else
                TxtMsg = Err2
                Return N
            End If
        End If

CheckRules:

        ' The key is the first call's flow string from character 9 onward plus the three-digit
        ' next call; for example, "07F+08F+" and call 88 give "07F+08F+088".
        Select Case Mid(CallArray(FlowCall1).Flow, 9) & Format(FlowCall2, "000")
            Case "07F+08F+088", "07F-08F-089", "07F+08F+026", "07F+08F+027", "07F-08F-536"
                TxtMsg = "reversal of body flow"
                Return -4
        End Select

        Select Case Format(FlowCall2, "000") & Format(SquForm, "000")
            Case "084026", "084027", "250026", "250027", "084046", "084049", "250046", "250049"
                ' This applies when character 2 of ActCode is "3" or characters 2-4 are "000", the
                ' same two ActCode cases as the tight-formation test above.
                If Mid(ActCode, 2, 1) = "3" Or Mid(ActCode, 2, 3) = "000" Then
                    TxtMsg = "bad call in tight formation"
                    Return -4
                End If
        End Select

        J = 0 : TxtMsg = ""

        For P = 1 To 4
            ' Each call's flow code supplies two characters per position, at characters 1-2, 3-4,
            ' 5-6 and 7-8.
            A1 = Mid(C1, P * 2 - 1, 2)
            A2 = Mid(C2, P * 2 - 1, 2)
            J = J + FlowRule(A1, A2, P)
        Next P

        ' A total of 4 over the four positions counts as a pass; any other total tries FlowAnalyze
        ' before rejecting with 4.
        If J <> 4 Then

            A1 = FlowAnalyze()

            ' FlowAnalyze must return the same 16-character layout as A9: characters 1-8 for the
            ' first call and 9-16 for the second.
            If Len(A1) <> 16 Then Return 4

            J = 0 : TxtMsg = ""

            For P = 1 To 4
                A2 = Mid(A1, P * 2 - 1, 2)
                A3 = Mid(A1, P * 2 + 7, 2)
                J = J + FlowRule(A2, A3, P)
            Next P

            If J <> 4 Then
                Return 4
            End If

        End If

        ' Both statements after Else belong to the Else branch, so TxtMsg is set only when a
        ' tight-formation warning was recorded.
        If Err2 = "" Then FlowKeyCheck = 1 Else TxtMsg = Err2 : FlowKeyCheck = N

    End Function

    ' Find pivots.

    Private Function FlowPivots() As String

        ' Gives one character per position: Y, N, + or -. Formations not listed get "NNNN".
        On Error Resume Next

        Select Case SquForm
            Case 6, 54 : FlowPivots = "YYYY"
            Case 15, 51 : FlowPivots = "Y-Y-"
            Case 16, 52 : FlowPivots = "Y+Y+"
            Case 46 : FlowPivots = "N+N+"
            Case 49 : FlowPivots = "-N-N"
            Case 64 : FlowPivots = "--++"
            Case 65 : FlowPivots = "++--"
            Case 79 : FlowPivots = "N+-+"
            Case 80 : FlowPivots = "N-+-"
            Case 101 : FlowPivots = "NNN+"
            Case 102 : FlowPivots = "-NNN"
            Case 26 : FlowPivots = "+Y+Y"
            Case 27 : FlowPivots = "Y-Y-"
            Case 28 : FlowPivots = "+YYY"
            Case 29 : FlowPivots = "YYY-"
            Case 30 : FlowPivots = "++++"
            Case 31 : FlowPivots = "----"
            Case 10, 60, 62 : FlowPivots = "++NN"
            Case 9, 61, 63 : FlowPivots = "--NN"
            Case 178 : FlowPivots = "N+++"
            Case 179 : FlowPivots = "---N"
            Case 86 : FlowPivots = "+++N"
            Case 87 : FlowPivots = "N+++"
            Case 113 : FlowPivots = "N++-"
            Case 114 : FlowPivots = "+--N"
            Case 116 : FlowPivots = "-++N"
            Case 115 : FlowPivots = "N--+"
            Case 111 : FlowPivots = "NN++"
            Case 91 : FlowPivots = "++NN"
            Case 112 : FlowPivots = "--NN"
            Case 92 : FlowPivots = "NN--"
            Case 32, 43, 75, 99, 133, 135, 153, 154 : FlowPivots = "Y+NN"
            Case 33, 42, 76, 100, 134, 136, 155, 156 : FlowPivots = "Y-NN"
            Case 58, 73, 77, 103, 137, 138, 157, 158 : FlowPivots = "+YNN"
            Case 59, 74, 78, 104, 139, 140, 159, 160 : FlowPivots = "Y-NN"
            Case 34 : FlowPivots = "N+NY"
            Case 35 : FlowPivots = "NYN-"
            Case 36 : FlowPivots = "N+-+"
            Case 37 : FlowPivots = "N-+-"
            Case 38 : FlowPivots = "N-NY"
            Case 39 : FlowPivots = "NYN-"
            Case 40 : FlowPivots = "N+++"
            Case 41 : FlowPivots = "N---"
            Case 202 : FlowPivots = "N+NN"
            Case 203 : FlowPivots = "N-NN"
            Case 204 : FlowPivots = "N+NN"
            Case 205 : FlowPivots = "N-NN"
            Case 206, 277 : FlowPivots = "NNN+"
            Case 207, 278 : FlowPivots = "NN-N"
            Case 105, 107, 123 : FlowPivots = "N+NN"
            Case 106, 108, 124 : FlowPivots = "N-NN"
            Case 198, 200, 249, 251, 253, 255, 257, 259, 269 : FlowPivots = "+NNN"
            Case 199, 201, 250, 252, 254, 256, 258, 260, 271 : FlowPivots = "-NNN"
            Case 261, 263 : FlowPivots = "+N++"
            Case 262, 264 : FlowPivots = "-N++"
            Case 265, 267 : FlowPivots = "+N--"
            Case 266, 268 : FlowPivots = "-N--"
            ' Select Case uses the first matching case, and these formation lists do not overlap
            ' with any earlier case.
            Case 7, 13, 82, 83, 141, 144, 149, 150, 161, 162, 165, 167, 169, 172, 174, 176, 270, 273 : FlowPivots = "N+NN"
            Case 8, 14, 81, 142, 143, 151, 152, 163, 164, 166, 168, 170, 171, 173, 175, 177, 272, 274 : FlowPivots = "-NNN"
            Case Else : FlowPivots = "NNNN"
        End Select

    End Function

End Class
