' Builds the automatic entries that are pushed onto the stack through AutoAddToStack and
' AddToStack. The decisions rest on form-level fields such as SquForm, BPlace, GPlace, Flipped,
' AutoMode and ModAllowed. AutoResolve maps a form group, the current SquForm, a four-part key and
' the trimmed form name to one fixed hyphen-separated code string. AutoGetPRH picks one of four
' six-digit strings by rotating an index. AutoMod picks a random module and pushes one computed
' value set for each preview row; ModLoad (when enabled) must fill LstModules and ListMod must
' fill LstModPreview before those lists are read. AutoModCheck scans a code string in 19-character
' records and asks AutoCallCheck about each one that qualifies.
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Returns True as soon as one branch has pushed a code string, and False when no branch
    ''' matches, so callers can try other handling. At most one AutoAddToStack call is made per
    ''' call; group 9 also makes three AddToStack calls first.
    ''' </summary>
    Private Function AutoResolve(ByVal FormGroup As Integer) As Boolean
        Dim CI As String = ""
        Dim CID As String
        Dim FrmName As String
        Dim DistUsed As Integer
        CID = ""
        ' Resume Next means a failing statement, for example inside GetFormName or a string
        ' function, is skipped rather than ending the function, and the remaining tests still run.
        On Error Resume Next
        DistUsed = GPlace - BPlace
        ' This wraps the place difference into 0 to 3 when both places lie in 0 to 3. For example,
        ' GPlace 1 and BPlace 3 give -2, which becomes 2.
        If DistUsed < 0 Then DistUsed = DistUsed + 4
        ' The four parts are concatenated as text. SelArr "2", RotB "1", RotG "1" and a distance
        ' of 1 give "2111", which matches the group 16, form 7 case below. The four-character Case
        ' keys only match when each part renders as a single character.
        CID = SelArr & RotB & RotG & CStr(DistUsed)
        FrmName = GetFormName(SquForm, False)
        ' The name is cut to its first 20 characters and trimmed, so the Right() suffix tests
        ' below see the last visible characters rather than padding.
        FrmName = Trim(Mid(FrmName, 1, 20))

        ' Once a group's body finishes without returning, control leaves this Select and reaches
        ' Return False. The CheckPosition label is reached only through the explicit GoTo lines.
        Select Case FormGroup
            Case 18
                Select Case SquForm
                    Case 239, 240, 243, 244
                        CI = "1140-0048"
                        AutoAddToStack(CI)
                        Return True
                    Case 245, 246, 247, 248
                        CI = "1140-0118"
                        AutoAddToStack(CI)
                        Return True
                    Case 233, 234, 235, 236
                        CI = "1130-0156"
                        AutoAddToStack(CI)
                        Return True
                    Case 237, 238, 242
                        CI = "1140-0048"
                        AutoAddToStack(CI)
                        Return True
                    ' For any other form in group 18, no code is pushed and the function returns
                    ' False.
                    Case Else
                End Select
            Case 16
                Select Case SquForm
                    Case 7
                        ' The key is consulted only for these specific forms. A key not listed
                        ' here drops through to the name tests that follow.
                        Select Case CID
                            Case "2111"
                                CI = "1100-1191-0070-1105-0075-1100-0168"
                                AutoAddToStack(CI)
                                Return True
                            Case "6123"
                                CI = "1130-0089-1100-0171"
                                AutoAddToStack(CI)
                                Return True
                            Case "5213"
                                CI = "1130-0089-1100-0171"
                                AutoAddToStack(CI)
                                Return True
                        End Select
                    Case 8
                        Select Case CID
                            Case "1211"
                                CI = "1130-0088-1100-0171"
                                AutoAddToStack(CI)
                                Return True
                            Case "1212"
                                CI = "1130-0088-1100-0168"
                                AutoAddToStack(CI)
                                Return True
                            Case "6120"
                                CI = "1106-0088-1100-0168"
                                AutoAddToStack(CI)
                                Return True
                            Case "5211"
                                CI = "1105-0088-1100-0171"
                                AutoAddToStack(CI)
                                Return True
                        End Select
                End Select
                If Right(FrmName, 5) = "SF IN" Or Right(FrmName, 6) = "SF OUT" Then
                    CI = "1130-0985"
                    AutoAddToStack(CI)
                    Return True
                End If
                ' A name that starts with "IN" but matches no suffix leaves the Select and returns
                ' False. Only names that do not start with "IN" are sent to CheckPosition.
                If Mid(FrmName, 1, 2) = "IN" Then
                    If Mid(FrmName, 1, 2) = "IN" Then
                        If Right(FrmName, 3) = "RHI" Or Right(FrmName, 3) = "LHI" Then
                            CI = "1130-0048-0024-1100-0088"
                            AutoAddToStack(CI)
                            Return True
                        End If
                        If Right(FrmName, 2) = "RH" Or Right(FrmName, 2) = "LH" Then
                            CI = "1130-0080-0024"
                            AutoAddToStack(CI)
                            Return True
                        End If
                    End If
                Else
                    GoTo CheckPosition
                End If
            ' Group 14 has no CheckPosition fallback. The prefix test comes first, so a name that
            ' both starts and ends with "RH" gets "1140-0985", not "1130-0156-0048".
            Case 14
                If Mid(FrmName, 1, 2) = "RH" Or Mid(FrmName, 1, 2) = "LH" Then
                    CI = "1140-0985"
                    AutoAddToStack(CI)
                    Return True
                End If
                If Right(FrmName, 2) = "RH" Or Right(FrmName, 2) = "LH" Then
                    CI = "1130-0156-0048"
                    AutoAddToStack(CI)
                    Return True
                End If
                If Right(FrmName, 6) = "FACING" Then
                    CI = "1130-0152-0080-0991"
                    AutoAddToStack(CI)
                    Return True
                End If
            Case 13
                Select Case SquForm
                    ' "34 To 41" is inclusive at both ends, so it covers eight forms.
                    Case 34 To 41
                        CI = "1130-0118"
                        AutoAddToStack(CI)
                        Return True
                    Case 202 To 205
                        CI = "1150-0118"
                        AutoAddToStack(CI)
                        Return True
                    Case 206, 207, 277, 278
                        CI = "1130-1191-0118"
                        AutoAddToStack(CI)
                        Return True
                End Select
            Case 12
                Select Case SquForm
                    Case 32
                        Select Case CID
                            Case "1110"
                                CI = "1130-0545-1100-0168"
                                AutoAddToStack(CI)
                                Return True
                            Case "2111"
                                CI = "1130-0545-1100-0171"
                                AutoAddToStack(CI)
                                Return True
                            Case "5211"
                                CI = "1105-0545-1100-0168"
                                AutoAddToStack(CI)
                                Return True
                        End Select
                    Case 42
                        Select Case CID
                            Case "6112"
                                CI = "1100-0070-0168"
                                AutoAddToStack(CI)
                                Return True
                            Case "5113"
                                CI = "1105-0462-1100-0171"
                                AutoAddToStack(CI)
                                Return True
                        End Select
                End Select
                ' Unlike group 16, this group gives "RHI" and "LHI" endings different code
                ' strings. A plain RH or LH ending gets a third string.
                If Mid(FrmName, 1, 2) = "IN" Then
                    If Right(FrmName, 3) = "RHI" Then
                        CI = "1130-0069-0120-0024"
                        AutoAddToStack(CI)
                        Return True
                    End If
                    If Right(FrmName, 3) = "LHI" Then
                        CI = "1130-0101-0120-0024"
                        AutoAddToStack(CI)
                        Return True
                    End If
                    If Right(FrmName, 2) = "RH" Or Right(FrmName, 2) = "LH" Then
                        CI = "1130-0120-0024"
                        AutoAddToStack(CI)
                        Return True
                    End If
                Else
                    GoTo CheckPosition
                End If
            ' Group 11 always returns True: any form or key not listed falls through to the
            ' default "1102-0981" at the end of the group.
            Case 11
                Select Case SquForm
                    Case 113
                        Select Case CID
                            Case "1111"
                                CI = "1106-0075-1100-0168"
                                AutoAddToStack(CI)
                                Return True
                            Case "1113"
                                CI = "1100-0171"
                                AutoAddToStack(CI)
                                Return True
                            Case "2110"
                                CI = "1100-0163-0171"
                                AutoAddToStack(CI)
                                Return True
                            Case "3110"
                                CI = "1100-0982-0171"
                                AutoAddToStack(CI)
                                Return True
                        End Select
                    ' "Case Is = 114" behaves exactly like "Case 114".
                    Case Is = 114
                        Select Case CID
                            Case "1110"
                                CI = "1100-0171"
                                AutoAddToStack(CI)
                                Return True
                            Case "4110"
                                CI = "1100-0171"
                                AutoAddToStack(CI)
                                Return True
                        End Select
                    Case Is = 111
                        Select Case CID
                            Case "2110"
                                CI = "1130-0051-1100-0171"
                                AutoAddToStack(CI)
                                Return True
                            Case "4110"
                                CI = "1100-0982-0171"
                                AutoAddToStack(CI)
                                Return True
                        End Select
                End Select
                CI = "1102-0981"
                AutoAddToStack(CI)
                Return True
            Case Is = 10
                Select Case SquForm
                    Case 48
                        Select Case CID
                            Case "4110"
                                CI = "1130-0982-0024-1100-0168"
                                AutoAddToStack(CI)
                                Return True
                            Case "5113"
                                CI = "1130-0051-1100-0171"
                                AutoAddToStack(CI)
                                Return True
                            Case "6113"
                                CI = "1130-0053-1100-0171"
                                AutoAddToStack(CI)
                                Return True
                        End Select
                End Select
                If Mid(FrmName, 1, 2) = "IN" Then
                    ' A name that is just "IN" satisfies both the prefix test and this suffix
                    ' test.
                    If Right(FrmName, 2) = "IN" Then
                        CI = "1130-0051-1100-0088"
                        AutoAddToStack(CI)
                        Return True
                    End If
                    If Right(FrmName, 3) = "OUT" Then
                        CI = "1130-0079-0051-1100-0088"
                        AutoAddToStack(CI)
                        Return True
                    End If
                    If Right(FrmName, 2) = "RH" Or Right(FrmName, 2) = "LH" Then
                        CI = "1130-0118-1150-0075-1130-0080-0024-1100-0088"
                        AutoAddToStack(CI)
                        Return True
                    End If
                Else
                    GoTo CheckPosition
                End If
            Case Is = 9
                ' Order matters here. "FACING Z" and "SPLIT Z" both end in "Z", so they must be
                ' tested before the generic "Z" ending below, which would otherwise claim them.
                If Right(FrmName, 8) = "FACING Z" Then
                    ' These three raw values are pushed before the code string, so they land on
                    ' the stack ahead of the entries that AutoAddToStack adds.
                    AddToStack(1100997, "")
                    AddToStack(545000, "")
                    AddToStack(90000, "")
                    CI = "1100-0545-0088"
                    AutoAddToStack(CI)
                    Return True
                End If
                If Right(FrmName, 7) = "SPLIT Z" Then
                    CI = "1100-0081-1140-0079-1100-0088"
                    AutoAddToStack(CI)
                    Return True
                End If
                If Right(FrmName, 3) = "2+6" Or Right(FrmName, 1) = "Z" Then
                    CI = "1100-0141-0079-0088"
                    AutoAddToStack(CI)
                    Return True
                End If

                ' Form numbers are checked only after the name tests. A form whose name ends in
                ' "Z" or "2+6" gets the name-based code even when its number is listed here.
                Select Case SquForm
                    Case 30
                        CI = "1100-0250-1140-0075"
                        AutoAddToStack(CI)
                        Return True
                    Case 31
                        CI = "1100-0250-1130-0075"
                        AutoAddToStack(CI)
                        Return True
                    Case 60
                        CI = "1130-0250-1160-0075-1100-1191-0070"
                        AutoAddToStack(CI)
                        Return True
                    Case 61
                        CI = "1130-0250-1150-0075-1100-1191-0070"
                        AutoAddToStack(CI)
                        Return True
                    Case 9
                        CI = "1140-0079-1130-0250-1150-0075-1100-1191-0070"
                        AutoAddToStack(CI)
                        Return True
                    Case 10
                        CI = "1140-0079-1130-0250-1160-0075-1100-1191-0070"
                        AutoAddToStack(CI)
                        Return True
                    Case 62, 63
                        CI = "1100-1193-0024-1100-0090-0088"
                        AutoAddToStack(CI)
                        Return True
                    Case 129, 132
                        CI = "1142-0075-1100-0088"
                        AutoAddToStack(CI)
                        Return True
                    Case 130, 131
                        CI = "1142-0075-1130-0024-1100-0088"
                        AutoAddToStack(CI)
                        Return True
                End Select
            Case 8
                Select Case SquForm
                    Case Is = 26
                        CI = "1100-0120-0088"
                        AutoAddToStack(CI)
                        Return True
                    Case Is = 27
                        CI = "1130-0076-1100-0120-0088"
                        AutoAddToStack(CI)
                        Return True
                    Case Is = 28
                        CI = "1100-0069-0120-0088"
                        AutoAddToStack(CI)
                        Return True
                    Case Is = 29
                        CI = "1130-0076-1100-0069-0120-0088"
                        AutoAddToStack(CI)
                        Return True
                    ' Any other form in group 8 pushes nothing, and the call returns False.
                    Case Else
                End Select
            Case Is = 7
                Select Case SquForm
                    Case 25
                        CI = "1100-1191-0091"
                        AutoAddToStack(CI)
                        Return True
                    Case 5
                        CI = "1100-0079-1191-0091"
                        AutoAddToStack(CI)
                        Return True
                    Case 49
                        CI = "1100-0096-1130-0024-1100-0088"
                        AutoAddToStack(CI)
                        Return True
                    Case 64
                        CI = "1140-0107-1130-0024-1100-0088"
                        AutoAddToStack(CI)
                        Return True
                    Case 65
                        CI = "1130-0075-1100-1191-0091"
                        AutoAddToStack(CI)
                        Return True
                    Case 79
                        CI = "1100-1191-0118"
                        AutoAddToStack(CI)
                        Return True
                    Case 80
                        CI = "1100-0080-1191-0091"
                        AutoAddToStack(CI)
                        Return True
                    Case 101, 102
                        CI = "1100-0048-0088"
                        AutoAddToStack(CI)
                        Return True
                End Select
            Case Is = 6
                Select Case SquForm
                    Case 21
                        CI = "1100-0088"
                        AutoAddToStack(CI)
                        Return True
                    Case 24
                        CI = "1100-0090-0088"
                        AutoAddToStack(CI)
                        Return True
                    Case 22
                        CI = "1130-0024-1100-0088"
                        AutoAddToStack(CI)
                        Return True
                    Case 23
                        CI = "1130-0079-1100-0088"
                        AutoAddToStack(CI)
                        Return True
                End Select
        End Select
        ' Reached for groups that are not listed, such as 15, 17 or anything below 6, and for
        ' listed groups whose tests all missed.
        Return False

' Reached from groups 16, 12 and 10 when the name does not start with "IN". Longer prefixes are
' tested first: "RHT"/"LHT" and "RHI"/"LHI" both begin with "RH" or "LH". If the two-letter test
' at the end came first, those names would all get "1142-0075".
CheckPosition:
        If Mid(FrmName, 1, 3) = "OUT" Then
            CI = "1140-0079"
            AutoAddToStack(CI)
            Return True
        End If
        If Mid(FrmName, 1, 4) = "FACE" Or Mid(FrmName, 1, 4) = "BACK" Or Mid(FrmName, 1, 3) = "RHT" Or Mid(FrmName, 1, 3) = "LHT" Then
            CI = "1140-0985"
            AutoAddToStack(CI)
            Return True
        End If
        If Mid(FrmName, 1, 3) = "RHI" Or Mid(FrmName, 1, 3) = "LHI" Then
            CI = "1140-0118-1142-0075"
            AutoAddToStack(CI)
            Return True
        End If
        If Mid(FrmName, 1, 2) = "RH" Or Mid(FrmName, 1, 2) = "LH" Then
            CI = "1142-0075"
            AutoAddToStack(CI)
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Returns "" for any FormID other than 0, 11 or 12. The result depends only on BPlace, Flipped
    ''' and the table for the chosen FormID.
    ''' </summary>
    Private Function AutoGetPRH(ByVal FormID As Integer) As String
        On Error Resume Next
        Dim First As Integer
        Dim Seq(4) As String
        ' A FormID of 0 is treated as 11 but starts the index at 1 instead of 0. For example, with
        ' BPlace 2 and Flipped 1, FormID 0 gives index 4 ("915011"), while FormID 11 gives index 3
        ' ("903011").
        If FormID = 0 Then FormID = 11 : First = 1
        Select Case FormID
            Case 11
                Seq(1) = "914011"
                Seq(2) = "902011"
                Seq(3) = "903011"
                Seq(4) = "915011"
                First = First + BPlace + Flipped
                ' One correction in each direction keeps the index in 1 to 4 only when the raw sum
                ' lies between -3 and 8.
                If First > 4 Then First = First - 4
                If First < 1 Then First = First + 4
                Return (Seq(First))
            ' This table is read from index 0 and is rotated the other way, by BPlace minus
            ' Flipped. For example, BPlace 0 and Flipped 1 give -1, which wraps to 3 and returns
            ' "902011".
            Case 12
                Seq(0) = "914011"
                Seq(1) = "915011"
                Seq(2) = "903011"
                Seq(3) = "902011"
                First = BPlace - Flipped
                If First < 0 Then First = First + 4
                If First > 3 Then First = First - 4
                Return (Seq(First))
        End Select
        Return ""
    End Function

    ''' <summary>
    ''' Returns True after pushing one randomly chosen module, and False when modules are not
    ''' allowed, the list is empty or the picked entry has ID 0. IsMod mirrors the return value.
    ''' </summary>
    Private Function AutoMod(ByVal type As Integer) As Boolean
        Dim ModID, PickIx, CallNo, ActOne, ActTwo, N As Integer
        Dim TestCode As String = ""
        Dim CT As String = ""
        Dim CID As String
        Dim TestCID As String
        CID = ""
        TestCID = ""
        ' The handler only does Resume Next, so in effect any failing statement is skipped and
        ' execution carries on with the next one.
        On Error GoTo ErrorHandler
        ' IsMod is cleared first, so it stays False on every early return and is set only on the
        ' success path.
        IsMod = False
        ' In AutoMode 4, a module may run only when ModAllowed is set and ControlLabel168.Uid is
        ' "1". A successful run clears ModAllowed again further down.
        Select Case AutoMode
            Case 4
                If ModAllowed = False Then Return False
                If ControlLabel168.Uid <> "1" Then Return False
        End Select
        ' The list is reloaded only when one of the two boxes is checked. Otherwise whatever
        ' LstModules already holds is used.
        If AutoModSamp.IsChecked = True Or AutoModCust.IsChecked = True Then ModLoad(type)
        If LstModules.Items.Count > 0 Then
            Randomize()
            ' CInt rounds rather than truncates, so the end indices are less likely than the
            ' middle ones. With 3 items, Rnd() times 2 gives 0 below 0.5, 1 from 0.5 to 1.5, and 2
            ' from 1.5 upward, so index 1 is picked about half the time.
            PickIx = CInt((LstModules.Items.Count - 1) * Rnd())
            ModID = CType(LstModules.Items(PickIx), ListItem).ListItemID
            If ModID = 0 Then Return False
            ' ListMod fills LstModPreview for the chosen ID, and the loop below reads its rows.
            ListMod(ModID, False)
            LastSent = ""
            For N = 0 To LstModPreview.Items.Count - 1
                CT = CType(LstModPreview.Items(N), ListItem).ListItemTag.ToString
                BoxRoutine.Text = CType(LstModules.Items(PickIx), ListItem).ListItemNme.ToString
                ' The row tag is read by position. Characters 1-3 hold a call number, 5-7 a second
                ' number, and 8-11 the code passed to GetIDFromActCode, whose result is split into
                ' two four-digit numbers.
                CID = Mid(CT, 8, 4)
                TestCID = GetIDFromActCode(CID)
                ActOne = CInt(Mid(TestCID, 1, 4))
                ActTwo = CInt(Mid(TestCID, 5, 4))
                ' When both numbers are zero, 1100997 is pushed once. Otherwise each non-zero
                ' number becomes n*1000+997, and a second number equal to the first is not pushed
                ' twice. For example, 1130 and 1100 push 1130997 and then 1100997.
                If ActOne = 0 And ActTwo = 0 Then AddToStack(1100997, "")
                If ActOne > 0 Then AddToStack((ActOne * 1000) + 997, "")
                If ActTwo > 0 And ActTwo <> ActOne Then AddToStack((ActTwo * 1000) + 997, "")
                CallNo = CInt(Mid(CT, 1, 3))
                ' Call numbers 991 to 997 are shifted down by 10 and given a 998 suffix, so 993
                ' pushes 983998. Any other call number is combined with characters 5-7 of the tag,
                ' so call 88 with "170" pushes 88170.
                If CallNo > 990 And CallNo < 998 Then
                    AddToStack(((CallNo - 10) * 1000) + 998, "")
                Else
                    AddToStack((CallNo * 1000) + CInt(Mid(CT, 5, 3)), "")
                End If

                ' The assignment replaces LastSent on each pass, so after the loop it holds only
                ' the final row's line. Format pads the numbers, so ActOne 5 becomes "0005".
                LastSent = Format(ActOne, "0000") & Format(ActTwo, "0000") & Format(CallNo, "000") & Mid(CT, 4, 4) & " " & CallArray(CallNo).ShortName & vbCrLf
            Next

            ' For type 24, the remaining count drops by the number of pushed rows. Str() renders a
            ' non-negative count with a leading space.
            If type = 24 Then
                Autos = Autos - LstModPreview.Items.Count
                AutoRemLab.Content = Str(Autos)
            End If
            Select Case AutoMode
                Case 4
                    ModAllowed = False
            End Select
            IsMod = True
            Return True
        End If
        Return False
ErrorHandler:
        Resume Next
    End Function

    ''' <summary>
    ''' Returns True, skipping all checks, unless the standard option is checked. It also returns
    ''' True immediately on a record above 900000 or on a record whose adjusted code has no nonzero
    ''' match in GetMove. It returns False only when AutoCallCheck rejects a record.
    ''' </summary>
    Private Function AutoModCheck(ByVal code As String) As Boolean
        Dim ActCheck As String = ""
        Dim CID As Integer
        Dim SelAct, D, N, Newest As Integer
        Dim SquMove As String = ""
        On Error Resume Next
        Dim M As Integer
        If AutoOptStandard.IsChecked <> True Then Return True
        ' The step of 19 visits each complete 19-character record and ignores a shorter tail. A
        ' 38-character string is read at positions 1 and 20.
        For D = 1 To Len(code) - 18 Step 19

            If Mid(code, D, 1) = "M" Then
                ' The record's digits at offsets 1-3 and 5-7 are combined into one number, so
                ' "088" and "170" give 88170. Records below 1001 are skipped.
                M = (CInt(Mid(code, D + 1, 3)) * 1000) + CInt(Mid(code, D + 5, 3))
                Select Case M
                    Case Is < 1001
                    Case Is > 900000
                        Return True
                    Case Else
                        ' This splits M back into its two parts. For example, 88170 gives N = 88
                        ' and CID = 170.
                        N = M \ 1000
                        CID = M - (N * 1000)
                        ActCheck = Mid(code, D + 8, 4)
                        SelAct = CInt(Mid(ActCheck, 1, 1))
                        ' The Mid statement overwrites the code's first digit in place with that
                        ' digit minus one, so "2110" becomes "1110" before it is matched and
                        ' passed on.
                        Mid(ActCheck, 1, 1) = CStr(SelAct - 1)
                        SquMove = GetMove(M)
                        Newest = 0
                        ' The loop searches the GetMove text for "X" followed by the adjusted code
                        ' and reads the next three characters as a number. When no match is found,
                        ' Newest stays 0, and the function returns True without checking later
                        ' records.
                        For SelAct = 1 To Len(SquMove)
                            If Mid(SquMove, SelAct, 1) = "X" Then
                                If Mid(SquMove, SelAct + 1, 4) = ActCheck Then
                                    Newest = CInt(Mid(SquMove, SelAct + 5, 3))
                                    Exit For
                                End If
                            End If
                        Next
                        If Newest = 0 Then Return True
                        If AutoCallCheck(N, CID, ActCheck) = False Then Return False
                End Select
            End If
        Next
        Return True
    End Function

End Class
