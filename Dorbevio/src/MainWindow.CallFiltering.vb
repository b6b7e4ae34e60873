Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Threading
Imports Microsoft
Imports Microsoft.Win32
Imports System.ComponentModel

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Returns True when the call should be hidden.
    ''' </summary>
    Private Function CallFiltered(CallID As Integer, FormID As Integer, CGroup As Integer) As Boolean
        ' Verify if Call Should be Filtered
        On Error Resume Next

        ' Groups of Calls to Show     0=All, 1=Male, 2=Female, 3=Strt, 4=Crns, 5=Break,...
        ' 6=Wheels, 7=Cpls, 8=Singles, 9=ABCD Center Pole as Group 9
        Select Case CGroup
            ' Groups 0 and 6 are always hidden. Group 9 is decided before the My Calls and
            ' category filters.
            Case 0, 6
                Return True

            Case 9      ' CP ABCD mode
                ' In CP mode only IDs 950-959 pass; otherwise only 960 passes.
                If CPMode Then
                    Select Case CallID
                        Case 950 To 959
                            Return False
                        Case Else
                            Return True
                    End Select
                Else
                    Return If(CallID = 960, False, True)
                End If

        End Select

        ' MyCalls are allways ok
        If ChkMyCalls.IsChecked And Not CallArray(CallID).InMyCalls And OptMyHide.IsChecked Then
            Return True
        End If

        ' Filter per Category
        If Mid(CallGroups, CGroup, 1) <> "1" Then Return True
        ' Don't show Singles in Chat Mode
        If Chat > 0 And CGroup = 8 Then Return True
        ' Calls 518 and 575 are offered only after the listed previous calls, themselves included.
        ' They skip the CP, YBlock and hex checks below.
        Select Case CallID
            Case 518
                Select Case LastCall
                    Case 35 To 38, 42, 59, 112, 130, 180, 433, 471, 518
                        Return False
                    Case Else
                        Return True
                End Select
            Case 575
                Select Case LastCall
                    Case 60, 80, 154, 550, 575
                        Return False
                    Case Else
                        Return True
                End Select
            Case Else
                ' CP mode leaves all remaining checks to CPCallFiltered.
                If CPMode Then
                    Return CPCallFiltered(CallID)
                End If

                If YBlock And CallArray(CallID).Gen > 0 Then Return True

                ' Hex = 1 hides a call in modes 0-1, and Hex = 2 hides it in modes 2-4.
                Select Case HexMode
                    Case 0, 1
                        If CallArray(CallID).Hex = 1 Then Return True

                    Case Else   '   2, 3, 4
                        If CallArray(CallID).Hex = 2 Then Return True

                        If HexMode > 1 Then
                            Select Case CallID

                                Case 159, 163, 439
                                    Return True

                                Case 427, 428
                                    If CTForm = 5 Or CTForm = 25 Then
                                        ' Cross 1/4 reverse taken as setup, so must be present in formation
                                        If MvInOut = 0 Then
                                            Return True
                                        End If
                                    End If

                            End Select
                            ' These checks use the call's Program value, not CallID. 341 and 342 are
                            ' allowed only in formation 21, and 339 only in 25.
                            Select Case CallArray(CallID).Program
                                Case 340, 343, 345, 348, 349, 379, 408
                                    Return True
                                Case 341, 342
                                    If CTForm <> 21 Then
                                        Return True
                                    End If
                                Case 339
                                    If CTForm <> 25 Then
                                        Return True
                                    End If
                            End Select

                            ' Mode 4 also requires HexZ.
                            If HexMode > 3 And Not CallArray(CallID).HexZ Then Return True

                        Else
                            Select Case CallID
                                Case 427 To 428
                                    If FormID = 5 Or FormID = 25 Then
                                        Return True
                                    End If
                            End Select

                        End If
                End Select
        End Select

        Return False
    End Function

    Private Function CheckActs(MvID As Integer, Move As String, IsMForm As Boolean, SPLCheck As Boolean) As Integer
        ' Check Acts For MvID Call & Acts
        ' IsMForm = True If Checking Mvmnt for Called Form  (used to avoid floor change errors)
        ' Returns   0 (if Call Not In Acts)
        '           1 (if Call In Acts)
        '           2 (MUST BE DDD)
        '           3 (NOT PERMIT After SLIDE)
        '          10 (SMART WITH WARNING)
        '          20 (Swing DDD)
        '          22 (RHdl Beau-Belle)
        '          25 (on Floor)
        '          29 (Acts Different than CallArray)
        '          42 (Ctr-Side DDD)
        '          44 (SIDE-SIDE DDD)
        '          99 (INCOMPLETE Call)
        'True if First Call in Event (on Floor)

        Dim I As Integer
        Dim ToForm As Integer

        Dim MvCode As String = ""
        Dim WCCode As String = ""
        Dim LCall As String
        Dim ZCode As String
        Dim XSequenceCount As Integer

        Dim CallID As Integer
        Dim FromForm As Integer
        Dim ZCnt As Integer
        Dim LCnt As Integer
        Dim FiltZone As String = ""
        Dim MFlag As Boolean
        Dim WFlag As Boolean
        Dim CPFrom As Integer
        Dim FrUBall As Integer

        LCall = ""
        WCCode = ""
        ZCode = ""

        ' Any runtime error, such as CInt on a non-digit substring, skips just that statement and
        ' carries on. A failed conversion leaves the variable unchanged.
        On Error GoTo L52
        Select Case HexMode
            Case Is < 2
                MvCode = ActCode
            Case Else
                ' In Hex we are checking rotated acts
                MvCode = CTCode
        End Select

        ' MvID packs the CallID above the formation in its last three digits; e.g. 518042 gives
        ' CallID 518 and FromForm 42.
        CallID = CInt(Int(MvID / 1000))
        FromForm = MvID - CallID * 1000

        ' With Auto mode and Standard checked, MFlag stays False.
        If AutoMode > 0 And AutoOptStandard.IsChecked Then
        Else

            'on Floor, call is available only if marked for Global Filters?
            For ZCnt = 2 To 4
                ' The loop exits at the first enabled group among 2-4. So MFlag depends only on
                ' whether any of them is on and on CallID.
                If Mid(CallGroups, ZCnt, 1) = "1" Then
                    Select Case CallID
                        Case 35, 38, 42, 122 To 129, 180, 372, 517, 550
                            MFlag = True
                        Case 23, 14, 15, 178, 440, 445
                            MFlag = True
                    End Select
                    Exit For
                End If
            Next ZCnt
        End If
        'Get Acts only at Beginning of Sequence (not part of Zone Spec)
        For LCnt = 4 To Len(Move)
            If Mid(Move, LCnt, 1) = "X" Then

                If CPMode Then
                    Select Case Mid(Move, LCnt + 2, 1)
                        ' if CP mode must not be target dancer & must not start with ZXYZ
                        Case "1", "3", "5", "6"

                        Case Else
                            Continue For
                    End Select
                    ' The segment passed runs from this X through the next X or the end of Move.
                    ' With fewer than 10 chars after the X, nothing is checked.
                    For CPFrom = LCnt + 10 To Len(Move)
                        If Mid(Move, CPFrom, 1) = "X" Or CPFrom = Len(Move) Then
                            If Not CPMoveFiltered(FromForm, Mid(Move, LCnt, CPFrom - LCnt + 1)) Then GoTo NextLCnt
                            Exit For
                        End If
                    Next CPFrom
                End If

                ToForm = CInt(Mid(Move, LCnt + 5, 3))

                ' MyFlag is a field reset for each act, so after return it reflects the last act
                ' examined.
                MyFlag = False
                If ChkMyCalls.IsChecked And Not CallArray(CallID).InMyCalls Then
                    MyFlag = True
                    If OptMyHide.IsChecked Then Continue For
                End If
                If Not CPMode And Mid(Move, LCnt + 2, 3) = "300" Then
                    Select Case CallID
                        Case 7, 8, 168, 171, 190, 465
                            Continue For
                    End Select
                End If
                If ToForm = 999 Or ToForm = 0 Then
                    If Not SPLMode Then Continue For
                End If
                'if Called form Leader's   Form
                If ChkMyForms.IsChecked Then
                    ' MyFormsList must be exactly 301 chars. Chars 1-300 are flags indexed by
                    ' formation ID, and char 301 is the digit threshold.
                    If Len(MyFormsList) = 301 Then
                        ' if called form is further than current form, is marked as MyForm
                        FrUBall = CInt(Mid(Move, LCnt + 6, 1))
                        If FrUBall > CInt(Mid(MyFormsList, 301, 1)) Then
                            MyFlag = True
                        End If

                        If Mid(MyFormsList, ToForm, 1) = "0" Then
                            MyFlag = True
                        End If
                    End If
                End If

                LCall = Mid(Move, LCnt + 1, 4)          ' Save 1st Call Starting Dancer
                If CPMode Then                          ' CP Mode flag in first position
                    Select Case Mid(LCall, 2, 1)
                        Case "1", "3", "5", "6"
                        Case Else
                            Return -1
                    End Select

                End If

                ' Only acts on floor "1" or the current floor, with dancer code 000 or a start
                ' code, are counted. The count later decides between Smart, incomplete (99) and
                ' unavailable.
                If Mid(LCall, 1, 1) = "1" Or Mid(LCall, 1, 1) = Mid(MvCode, 1, 1) Then
                    Select Case CInt(Mid(LCall, 2, 3))
                        Case 0
                            WCCode = LCall
                            ZCode = LCall
                            XSequenceCount += 1
                        Case 100, 200, 300, 400, 500, 600, 10, 20, 50, 60, 70, 80
                            WCCode = LCall          ' Start Dancer
                            XSequenceCount += 1
                    End Select
                End If

                ' The loose match compares only the 3-digit dancer code. The strict match compares
                ' all four chars as numbers, so leading zeros do not matter.
                If Mid(LCall, 1, 1) = "1" Or YBlock Or IsArky Or MFlag Then
                    If Right(LCall, 3) = Right(MvCode, 3) Then
                        WFlag = True
                    End If
                Else
                    If CInt(LCall) = CInt(MvCode) Then
                        WFlag = True
                    End If
                End If
                If WFlag Then
                    If Not YZMCheck.IsChecked And (ZMode = 3 And Not IsMForm) Then

                        ' Every Y...Z zone up to the next X is tested, and any crossed zone makes
                        ' the act unavailable.
                        For ZCnt = LCnt + 10 To Len(Move)  ' Look for Zones
                            Select Case Mid(Move, ZCnt, 1)
                                Case "X"
                                    Exit For
                                Case "Y"
                                    For I = ZCnt + 1 To Len(Move)
                                        If Mid(Move, I, 1) = "Z" Then
                                            FiltZone = Mid(Move, ZCnt + 1, I - ZCnt - 1)
                                            If ZCrossed(FiltZone) Then Return 0
                                            Exit For
                                        End If
                                    Next I
                            End Select
                        Next ZCnt
                    End If
                    Return 1 ' Call is Available
                End If
            End If
NextLCnt:
        Next LCnt

        ' Check if Call can be done when using Smart 
        If Not ChkSmart.IsChecked Or IsArky Or SPLCheck Or SPLMode Or HexMode > 3 Or CrtMode = 15 Then
            Return 0
        End If

        'Call Not in Acts, but is it Smart? (ComingFrom match acts)
        If Mid(LCall, 1, 1) <> "1" And Not MFlag Then
            If Mid(LCall, 1, 1) <> Mid(MvCode, 1, 1) Then
                Return 0
            End If
        End If

        If CInt(Int(MvID / 1000)) = 499 Then Return 0
        ' Skip Insert before DDD if filtering on FromDancer
        If CPMode And Not WCCode = "" Then
            If XSequenceCount > 1 Then Return -1
        End If

        If AsymIsOn() Then Return 0

        ' ZCode is only set alongside the count, so it is empty here and 99 is returned.
        Select Case XSequenceCount
            Case 0      'No progression or code is complete
                'Call with no XSeq  .e.g Rdg Yr
                If ZCode = "" Then
                    Return 99
                Else
                    Return 0
                End If
            Case 1

                ' one sequence exists
                If CPMode Then
                    ' The result depends on which side of group 5 the formation groups of FromForm
                    ' and of the last act's ToForm fall: 44, 42, 22 or 24.
                    Dim GroupFrom As Integer = GetFGroup(FromForm, False)
                    Dim GroupTo As Integer = GetFGroup(ToForm, False)

                    Select Case GroupFrom
                        Case Is > 5
                            If GroupTo > 5 Then
                                Return 44
                            Else
                                Return 42
                            End If
                        Case Else
                            If GroupTo < 6 Then
                                Return 22
                            Else
                                Return 24
                            End If
                    End Select
                Else
                    Return MarkAsSmart(MvID, WCCode)
                End If
            Case Is > 1
                Return If(ZCode <> "", 99, 0)   ' Progression at start - Incomplete

        End Select

        Return 0

L52:
        Resume Next
    End Function

    Private Function MarkAsSmart(MvID As Integer, XCode As String) As Integer
        On Error Resume Next
        '   Mark As Smart 

        Dim LastCallID As Integer = CInt(Mid(ActCode, 2))
        Dim LstSpinCallID As Integer = LastCallID - CInt(Int(LastCallID / 100)) * 100
        Dim LtCh As String = Mid(XCode, 2, 3)

        ' Each start code returns 0 when the last call was its counterpart: 100/200, 300/400 and
        ' 500/600 on the whole ID, 10/20, 50/60 and 70/80 on the spin part. Unmatched codes also
        ' return 0.
        Select Case LtCh
            Case "000"
                MarkAsSmart = 99
            Case "100"
                If LastCallID = 200 Then Return 0
                MarkAsSmart = 2
            Case "200"
                If LastCallID = 100 Then Return 0
                MarkAsSmart = 3
            Case "300"
                If LastCallID = 400 Then Return 0
                MarkAsSmart = 4
            Case "400"
                If LastCallID = 300 Then Return 0
                MarkAsSmart = 5
            Case "500"
                If LastCallID = 600 Then Return 0
                MarkAsSmart = 6
            Case "600"
                If LastCallID = 500 Then Return 0
                MarkAsSmart = 7
            Case "010"
                '   Spin in Middle of Prev Spin
                If LstSpinCallID = 20 Then Return 0
                MarkAsSmart = 10
            Case "020"
                '   Spin in Middle of Prev Spin
                If LstSpinCallID = 10 Then Return 0
                MarkAsSmart = 20
            Case "050"
                If LstSpinCallID = 60 Then Return 0
                MarkAsSmart = 50
            Case "060"
                If LstSpinCallID = 50 Then Return 0
                MarkAsSmart = 60
            Case "070"
                If LstSpinCallID = 80 Then Return 0
                MarkAsSmart = 70
            Case "080"
                If LstSpinCallID = 70 Then Return 0
                MarkAsSmart = 80
        End Select
    End Function

    Private Sub AddToKeyList(MvID As Integer, Key As String, Name As String, Voice As String, ToolTip As String)
        On Error Resume Next
        Dim XAct As String

        ' Fixed columns are key 1-12, name 13-32, voice 33-82, MvID 83-90 and tooltip from 91.
        ' PadRight never truncates, so longer fields shift every later column that FillCallList
        ' reads by position.
        XAct = Key.PadRight(12) & Name.PadRight(20) & Voice.PadRight(50) & Format(MvID, "00000000") & ToolTip
        KeyList.Add(XAct)
    End Sub

    ''' <summary>
    ''' Unknown codes return an empty string.
    ''' </summary>
    Private Function GetAltName(AltAct As Integer) As String
        On Error Resume Next
        Select Case AltAct
            Case 1
                Return "ALL"
            Case 2
                Return "HD"
            Case 3
                Return "SD"
            Case 4
                Return "CT"
            Case 5
                Return "END"
            Case 6
                Return "VCT"
            Case 7
                Return "VEND"
            Case 10
                Return "INF"
            Case 20
                Return "OUTF"
            Case 50
                Return "BS"
            Case 60
                Return "GS"
            Case 70
                Return "BX"
            Case 80
                Return "BL"
            Case Else
                Return ""
        End Select
    End Function

    Private Sub FillCallList()
        Dim LCtr As Integer
        Dim Vis As Label
        Dim LLab As Label

        Dim XLine As String = ""
        Dim ItemList As New List(Of String)

        On Error Resume Next

        ' Sort Call List
        For LCtr = 0 To KeyList.Count - 1
            XLine = KeyList(LCtr)
            ' If more than one option were checked, each call would be added once per option.
            If OptName.IsChecked Then
                ItemList.Add((Mid(XLine, 13, 20).PadRight(50) & Mid(XLine, 83)))
            End If
            If OptKey.IsChecked Then
                ItemList.Add((Mid(XLine, 1, 12).PadRight(50) & Mid(XLine, 83)))
            End If
            If OptKeyName.IsChecked Then
                ItemList.Add((Mid(XLine, 1, 32).PadRight(50) & Mid(XLine, 83)))
            End If
            If OptVoiceCmd.IsChecked Then
                ItemList.Add(Mid(XLine, 33))
            End If
        Next LCtr
        ItemList.Sort()
        For LCtr = 0 To ItemList.Count - 1
            ' LIndex is not reset here, so filling continues after labels already used. Only LLab1
            ' to LLab180 are filled, and the rest are dropped.
            LIndex += 1
            If LIndex < 181 Then
                LLab = CType(GrdList.FindName("LLab" & LIndex), Label)
                If Not IsNothing(LLab) Then
                    LLab.Content = Trim(Mid(ItemList(LCtr), 1, 50))
                    Dim AID As Integer = CInt(Mid(ItemList(LCtr), 51, 8))
                    LLab.ToolTip = Mid(ItemList(LCtr), 59)
                    ' IDs above 97000000 must be tested before the wider > 999999 case.
                    Select Case AID
                        Case Is > 97000000
                            LLab.BorderBrush = Brushes.Plum
                        Case Is > 999999
                            LLab.BorderBrush = Brushes.Pink
                        Case Is < 1000
                            Select Case AID
                                ' IDs 981-986 take the background of CLabGen1 to CLabGen6.
                                Case 981 To 986
                                    Vis = CType(GrdList.FindName("CLabGen" & AID - 980), Label)
                                    LLab.BorderBrush = Vis.Background
                                Case Else
                                    LLab.BorderBrush = GetColor(6)
                            End Select
                        Case Else
                            LLab.BorderBrush = Brushes.White
                    End Select

                    ' The Tag keeps the full ID as text, including the range that picked the
                    ' colour.
                    LLab.Tag = CStr(AID)
                    LLab.Visibility = Visibility.Visible
                End If

            End If
        Next LCtr

    End Sub

End Class
