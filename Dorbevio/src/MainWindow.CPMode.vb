' Loads entries from the explore list into the square, opens an external Checkers program with a
' fixed-width data string, and turns CP mode on or off. ExplShow either replays a selected call or
' switches to a selected formation. LbChecker_MouseDown starts Checkers.exe and then calls
' WriteCheckers, which passes its string to BaseFile.ChangeBaseFile. CPSet shows or hides labels,
' buttons and dancers through CPNumsVisibility and CPVisibility, and the remaining functions are
' fixed lookup tables over call, formation, move and act codes. Most methods use On Error Resume
' Next, so a failing statement is skipped and the following ones still run.
Imports System.Diagnostics
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Shapes

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Entries whose name starts with three blank characters are calls to replay. Every other entry
    ''' is a formation, which is selected and whose formation group is then listed.
    ''' </summary>
    Private Sub ExplShow()
        Dim Acts As String = ""
        Dim CallIx, OldForm, ID, GenIndex, Form As Integer
        Dim SubForm As String = ""
        Dim HexFld As Boolean = False
        ' From here a failing statement is skipped, for example reading Items(SelectedIndex) when
        ' nothing is selected, and the next line still runs.
        On Error Resume Next
        ' The check comes before ResetSquare, so a refused switch leaves the current square
        ' untouched.
        If IsLoad Or ReadyToQuit() = False Then Exit Sub
        ResetSquare()
        ' A HexMode of -1 or lower means square mode. Any higher value sends the formation to
        ' HexForm and the acts through the hex setters.
        If HexMode > -1 Then HexFld = True
        ID = CType(LstExploreForms.Items(LstExploreForms.SelectedIndex), ListItem).ListItemID
        SubForm = CType(LstExploreForms.Items(LstExploreForms.SelectedIndex), ListItem).ListItemNme
        Select Case Trim(Mid(SubForm, 1, 3))
            Case ""
                ' For a call entry the tag holds the act code, and its first digit sets GenIndex
                ' below.
                Acts = CType(LstExploreForms.Items(LstExploreForms.SelectedIndex), ListItem).ListItemTag
                ' The call ID packs the CallArray index and the formation. For example, 12045
                ' gives CallIx 12 and OldForm 45.
                CallIx = Int(ID / 1000)
                OldForm = ID - (CallIx * 1000)
                Select Case HexFld
                    Case False
                        SquForm = OldForm
                    Case True
                        HexForm = OldForm
                End Select
                SelectForm(OldForm)
                ' This is the first digit of the act code minus one, with 0 raised to 1. So "1…"
                ' and "2…" both give 1, and "3…" gives 2.
                GenIndex = CInt(Mid(Acts, 1, 1)) - 1
                If GenIndex = 0 Then GenIndex = 1
                If ChkExploreFlip.IsChecked Then FasrClick("F", 1, False)
                Select Case HexFld
                    Case False
                        SetActsFromCode(Acts)
                    Case True
                        ' HexMode is set to 0 before the hex acts are applied, whatever value it
                        ' held on entry.
                        HexMode = 0
                        HexSetActsFromCode(Acts)
                End Select
                FasrClick("R", GenIndex, True)
                ActCode = Acts
                ' NextCall gets the packed ID rather than CallIx, while the name is looked up by
                ' CallIx.
                NextCall(ID, CallArray(CallIx).FullName)
                ' For Admin 1 the label shows the unpacked parts, e.g. "C 12 F 45" for ID 12045.
                If Admin = 1 Then LbExploreID.Content = "C " & CallIx & " F " & OldForm
            Case Else
                Form = ID
                ExClear()
                ' The call length is zeroed along with ExClear, so the chosen formation starts
                ' with no calls.
                CallLen = 0
                SelectForm(Form)
                ' The list is rebuilt for the group of the new formation, using the hex or square
                ' grouping.
                ListForms(GetFGroup(Form, HexFld), Form, True)
                If Admin = 1 Then LbExploreID.Content = "F " & Form
        End Select

    End Sub

    ''' <summary>
    ''' If Process.Start throws, control jumps to L0. In that case Checkers stays unchanged and
    ''' WriteCheckers is not run.
    ''' </summary>
    Private Sub LbChecker_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles LbChecker.MouseDown
        On Error GoTo L0
        CheckersProc = Process.Start(crtdir & "Checkers.exe")
        Checkers = True
        WriteCheckers()
        HidePanels()
        Exit Sub
L0:
        ' The message names the folder crtdir that Process.Start looked in.
        Msg = "Could not start 'Checkers.exe'. This program should be located in" & vbCrLf & vbCrLf & crtdir
        CallMessage(1, 2, 2, "Start Checkers", "")
    End Sub

    ''' <summary>
    ''' Builds a string of a 114-character header followed by whatever ToCheckers.txt already held
    ''' past its first 114 characters.
    ''' </summary>
    Private Sub WriteCheckers()
        Dim k, CheckColor As String
        Dim Block As String = ""
        Dim ExtraDataPer8 As String = ""
        Dim ExtraData As String = ""
        Dim n As Integer
        ' If the existing file has fewer than two characters, the colour pair defaults to "11".
        CheckColor = "11"
        On Error Resume Next
        n = 1
        ' Eight ICol values, two digits each, make 16 characters. A value above 99 would widen its
        ' field and shift every later offset.
        Do
            ExtraDataPer8 = ExtraDataPer8 & Format(ICol(n), "00")
            n += 1
        Loop Until n > 8
        ' CrtMode 0 and 13 each add eight 12-character records (4+4+4 or 4+4+2+2), 96 characters
        ' in all. Any other mode adds no records.
        Select Case CrtMode
            Case 0
                n = 1
                Do
                    ExtraDataPer8 = ExtraDataPer8 & Format(VLeft(n), "0000") & Format(VTop(n), "0000") & Format(VTag(n), "0000")
                    n += 1
                Loop Until n > 8
            Case 13
                n = 1
                Do
                    ExtraDataPer8 = ExtraDataPer8 & Format(ExFrames(269, n, 0), "0000") & Format(ExFrames(269, n, 1), "0000") & Format(ExDancer(n), "00") & Format(ExFrames(269, n, 2), "00")
                    n += 1
                Loop Until n > 8
        End Select
        ExtraData = BaseFile.ReadBaseFile(crtdir & "ToCheckers.txt")
        If Len(ExtraData) > 1 Then CheckColor = Mid(ExtraData, 1, 2)
        ' 2 colour characters + 16 + 96 = 114, so Block keeps the file from character 115 on and
        ' overwrites only the header.
        If Len(ExtraData) > 114 Then Block = Mid(ExtraData, 115)
        k = CheckColor & ExtraDataPer8 & Block
        BaseFile.ChangeBaseFile(k)

    End Sub

    ''' <summary>
    ''' CP mode is left only when ReadyToQuit agrees. GetShadows("") runs after CPSet has restored
    ''' the normal display.
    ''' </summary>
    Private Sub Bt2CPClose_Click(sender As Object, e As RoutedEventArgs) Handles Bt2CPClose.Click
        On Error Resume Next
        If ReadyToQuit() Then
            CPSet(0)
            GrdCPMode.Visibility = Visibility.Hidden
            GetShadows("")
        End If
    End Sub

    ''' <summary>
    ''' Mode 0 leaves CP mode and Mode 1 enters it. Any other value changes nothing. Both branches
    ''' set the active labels to "CT" and "END".
    ''' </summary>
    Private Sub CPSet(Mode As Integer)
        On Error Resume Next
        Select Case Mode
            Case 0
                CPMode = False
                GrdCPMode.Visibility = Visibility.Hidden
                AppLabelZero.Visibility = Visibility.Visible
                AppLabelOne.Visibility = Visibility.Visible
                AppLabelTwo.Visibility = Visibility.Visible
                AppLabelThree.Visibility = Visibility.Visible
                PrimaryLabel20.Visibility = Visibility.Hidden
                AppLabelFour.Visibility = Visibility.Visible
                PrimaryLabel14.Visibility = Visibility.Visible
                AppLabelZero.Visibility = Visibility.Visible
                AppLabelNine.Visibility = Visibility.Visible
                AppLabelTen.Visibility = Visibility.Visible
                ActiveLabelOne.Content = "CT"
                ActiveLabelOne.ToolTip = "CENTER 2 ACTIVE"
                ActiveLabelTwo.Content = "END"
                ActiveLabelTwo.ToolTip = "END 2 ACTIVE"
                BtRoutExplore.Visibility = Visibility.Visible
                BtRevCall.Visibility = Visibility.Visible
                BtInsertCall.Visibility = Visibility.Visible
                BtRemoveCall.Visibility = Visibility.Visible
                BtModules.Visibility = Visibility.Visible
                CPNumsVisibility(True)
                ' All four boys and girls, with their rectangle and circle markers, become visible
                ' again.
                CPVisibility(0, 0, "ALL")
                ResetSquare()
            Case 1
                CPMode = True
                GrdCPMode.Visibility = Visibility.Visible
                AppLabelZero.Visibility = Visibility.Hidden
                AppLabelOne.Visibility = Visibility.Hidden
                AppLabelTwo.Visibility = Visibility.Hidden
                AppLabelThree.Visibility = Visibility.Hidden
                PrimaryLabel20.Visibility = Visibility.Visible
                AppLabelFour.Visibility = Visibility.Hidden
                PrimaryLabel14.Visibility = Visibility.Hidden
                AppLabelZero.Visibility = Visibility.Hidden
                AppLabelNine.Visibility = Visibility.Hidden
                AppLabelTen.Visibility = Visibility.Hidden
                ActiveLabelOne.Content = "CT"
                ActiveLabelOne.ToolTip = "CENTER 2 ACTIVE"
                ActiveLabelTwo.Content = "END"
                ActiveLabelTwo.ToolTip = "END 2 ACTIVE"
                BtRoutExplore.Visibility = Visibility.Hidden
                BtRevCall.Visibility = Visibility.Hidden
                BtInsertCall.Visibility = Visibility.Hidden
                BtRemoveCall.Visibility = Visibility.Hidden
                BtModules.Visibility = Visibility.Hidden
                CPNumsVisibility(False)
                ResetSquare()
                ' The two ActClick calls come after ResetSquare, so they act on the freshly reset
                ' square.
                ActClick(0, 1)
                ActClick(1, 1)
        End Select

    End Sub

    ''' <summary>
    ''' Shows or hides the four number labels Num12, Num22, Num14 and Num24 together.
    ''' </summary>
    Private Sub CPNumsVisibility(vis As Boolean)
        On Error Resume Next
        Select Case vis
            Case False
                Num12.Visibility = Visibility.Hidden
                Num22.Visibility = Visibility.Hidden
                Num14.Visibility = Visibility.Hidden
                Num24.Visibility = Visibility.Hidden
            Case True
                Num12.Visibility = Visibility.Visible
                Num22.Visibility = Visibility.Visible
                Num14.Visibility = Visibility.Visible
                Num24.Visibility = Visibility.Visible
        End Select
    End Sub

    ''' <summary>
    ''' "ALL" and "NONE" cover dancers 1 to 4. "IND" only shows dancer i and never hides it. Any
    ''' other string does nothing.
    ''' </summary>
    Private Sub CPVisibility(i As Integer, gen As Integer, vis As String)
        Dim B, G As Border
        Dim R As Rectangle
        Dim C As Rectangle
        Dim n As Integer
        On Error Resume Next
        Select Case vis
            Case "ALL", "NONE"
                For n = 1 To 4
                    ' FindName returns Nothing for a missing name, and the resulting error on
                    ' setting Visibility is skipped.
                    B = GrdFloor.FindName("Boy" & n)
                    G = GrdFloor.FindName("Girl" & n)
                    R = GrdFloor.FindName("Rec" & n)
                    C = GrdFloor.FindName("Circ" & n)
                    Select Case vis
                        Case "ALL"
                            B.Visibility = Visibility.Visible
                            R.Visibility = Visibility.Visible
                            G.Visibility = Visibility.Visible
                            C.Visibility = Visibility.Visible
                        Case "NONE"
                            B.Visibility = Visibility.Hidden
                            R.Visibility = Visibility.Hidden
                            G.Visibility = Visibility.Hidden
                            C.Visibility = Visibility.Hidden
                    End Select
                Next
            Case "IND"
                ' gen 1 shows the boy with his rectangle, gen 2 shows the girl with her circle,
                ' and any other gen does nothing.
                Select Case gen
                    Case 1
                        B = GrdFloor.FindName("Boy" & i)
                        R = GrdFloor.FindName("Rec" & i)
                        B.Visibility = Visibility.Visible
                        R.Visibility = Visibility.Visible
                    Case 2
                        G = GrdFloor.FindName("Girl" & i)
                        C = GrdFloor.FindName("Circ" & i)
                        G.Visibility = Visibility.Visible
                        C.Visibility = Visibility.Visible
                End Select
        End Select
    End Sub

    ''' <summary>
    ''' Reads digits 2 to 4 of the code. For example, "1130" passes all three tests and gives True,
    ''' while "1120" fails on digit 3 and gives False.
    ''' </summary>
    Private Function CPActives(a As String) As Boolean
        On Error Resume Next
        Select Case CInt(Mid(a, 2, 1))
            Case 0, 2, 4
                Return False
            Case Else
                'Ignore Lines in Main Call list
                Select Case CInt(Mid(a, 3, 1))
                    Case 0, 2, 4, 7, 8
                        Return False
                    Case Else
                        'Ignore Lines in Mini Call list
                        If CInt(Mid(a, 4, 1)) = 2 Then Return False
                End Select
                Return True
        End Select
    End Function

    ''' <summary>
    ''' Returns True only for the IDs listed. IDs that appear twice in the list match just once.
    ''' </summary>
    Public Function CPCallFiltered(CallID As Integer) As Boolean
        On Error Resume Next
        Select Case CallID
            Case 8, 9, 19, 20, 432, 496, 21, 22, 431, 494, 495, 431, 432, 97, 422, 480, 479, 460, 461, 205, 316, 420, 306, 32, 33, 357, 358, 544
                Return True
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Sorts formation IDs into class 1, class 2 or 0 for everything else, for example 59 gives 2
    ''' and 3 gives 0.
    ''' </summary>
    Private Function CPIsForm(FormID As Integer) As Integer
        On Error Resume Next
        Select Case FormID
            Case 2, 4, 208, 226, 227, 280
                Return 1
            Case 7, 8, 21, 22, 32, 42, 48, 57 To 61, 97, 98, 165, 166, 198 To 205, 281 To 288
                Return 2
        End Select
        Return 0
    End Function

    ''' <summary>
    ''' Returns True or False from three rules in order: the formation classes, the special cases 48
    ''' and 57, and then the character scan below.
    ''' </summary>
    Private Function CPMoveFiltered(FormID As Integer, Move As String) As Boolean
        On Error Resume Next
        ' Characters 6 to 8 hold the target formation, e.g. "004" gives 4.
        Dim Form As Integer = CInt(Mid(Move, 6, 3))
        If CPIsForm(FormID) = 1 Then
            Select Case CPIsForm(Form)
                Case 1
                    ' From class-1 formation 2, a target of 4 gives True while a target of 2 falls
                    ' through to the later rules.
                    If Form <> FormID Then Return True
                Case 2
                    Return True
            End Select
        End If
        Select Case FormID
            Case 48, 57
                Select Case Form
                    Case 2, 4
                        Return True
                End Select
        End Select
        ' When character 3 is "2" or "4", the scan is skipped and the function returns False.
        If Mid(Move, 3, 1) <> "2" And Mid(Move, 3, 1) <> "4" Then
            Dim n, o As Integer
            For n = 11 To Len(Move)
                If Mid(Move, n, 1) = "Y" Then
                    ' A "Y" whose characters n+3 and n+4 are "00" or "44" is passed over without a
                    ' scan.
                    Select Case Mid(Move, n + 3, 2)
                        Case "00", "44"
                        Case Else
                            ' The scan runs from n+8 up to the next "Y" or "Z". Finding any listed
                            ' letter first returns False, and if none is found in any segment the
                            ' result is True.
                            For o = n + 8 To Len(Move)
                                Select Case Mid(Move, o, 1)
                                    Case "Y", "Z"
                                        Exit For
                                    Case "T", "L", "R", "S", "H", "C", "I", "J", "K"
                                        Return False
                                End Select
                            Next
                    End Select
                End If
            Next
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Codes that share a label differ by 200 (e.g. 110 and 310). Unknown codes give "".
    ''' </summary>
    Public Function CPGetActName(ac As String) As String
        On Error Resume Next
        Select Case CInt(ac)
            Case 100, 300 : Return "ALL"
            Case 101, 301 : Return "AS CPL"
            Case 500 : Return "CT"
            Case 600 : Return "END"
            Case 110, 310 : Return "INF"
            Case 120, 320 : Return "OUTF"
            Case 130, 330 : Return "TWC"
            Case 140, 340 : Return "ANY"
            Case 150, 350 : Return "BS"
            Case 160, 360 : Return "GS"
        End Select
        Return ""
    End Function

    ''' <summary>
    ''' Colours out-labels for some formations and puts HOME or PROMENADE HOME codes on CLabGen12
    ''' and CLabGen13.
    ''' </summary>
    Private Sub CPCheckOuts(FormID As Integer)
        Dim co As Integer
        Dim OutCol As Integer = 5
        On Error Resume Next
        Select Case FormID
            Case 2, 280, 48, 22, 32, 58
                ' Colour 5 is used when RotB equals RotG, and colour 6 otherwise.
                If RotB <> RotG Then OutCol = 6
                ' Labels whose tag is empty or "0" keep their colour.
                If ControlLabel168.Tag.ToString <> "" And ControlLabel168.Tag.ToString <> "0" Then ControlLabel168.Background = GetColor(OutCol)
                If ControlLabel5.Tag.ToString <> "" And ControlLabel5.Tag.ToString <> "0" Then ControlLabel5.Background = GetColor(OutCol)
                If ControlLabel171.Tag.ToString <> "" And ControlLabel171.Tag.ToString <> "0" Then ControlLabel171.Background = GetColor(OutCol)
        End Select
        Select Case FormID
            Case 48
                CLabGen12.Tag = CStr(42427048)
                CLabGen12.Background = GetColor(5)
                CLabGen12.ToolTip = "HOME"
            ' The last three digits of each code repeat the formation, e.g. 8 with Flipped 3 gives
            ' 903008.
            Case 8
                If SelArr = 1 Or SelArr = 4 Then
                    Select Case Flipped
                        Case 0 : co = 901008
                        Case 3 : co = 903008
                    End Select
                End If
            Case 168
                If SelArr = 1 Or SelArr = 4 Then
                    Select Case Flipped
                        Case 0 : co = 902168
                        Case 3 : co = 904168
                    End Select
                End If
        End Select
        ' co stays 0 when no case matched, and CLabGen13 is then left as it was.
        If co > 0 Then
            CLabGen13.Tag = CStr(co)
            CLabGen13.Background = GetColor(5)
            CLabGen13.ToolTip = "PROMENADE HOME"
        End If
    End Sub

    ''' <summary>
    ''' The result is a four-digit code followed by a label, e.g. 1101 gives "1131Infacers". Unknown
    ''' IDs give "0000" with no label.
    ''' </summary>
    Private Function CPSubstituteActID(CmdID As Integer) As String
        Dim s As String
        On Error Resume Next
        Select Case CmdID
            Case 1100 : s = "1110All"
            Case 1130 : s = "1150Very Centers"
            Case 1140 : s = "1160Very Ends"
            Case 1101 : s = "1131Infacers"
            Case 1102 : s = "1132Outfacers"
            Case 1105 : s = "1115Boys"
            Case 1106 : s = "1116Girls"
            Case 1191 : s = "1191As Couples"
            Case 1193 : s = "1193Those who can"
            Case 1194 : s = "1194Anyhand"
            Case 1195 : s = "1195Arky"
            Case Else : s = "0000"
        End Select
        Return s
    End Function

End Class
