' Builds a four-digit action code from the shared column selection state, and turns the current
' action code back into per-position marks. GetActCode copies ActCol and ActTag into local work
' arrays. It may move the active state between columns by comparing tag digits against NameLab,
' then writes one code digit per group of columns. It also updates the labels and the current
' action name, and for alternate head or side tags it updates ActTag(1) or ActTag(2). SetActMark
' reads the shared ActCode string and sets four flags in ActMark or FlowActMark, after which
' MarkExceptions adjusts ActMark for a few forms. Both methods use On Error Resume Next, so a
' failed conversion skips that statement and execution continues.
Imports System.Windows
Imports System.Windows.Controls
Imports SharpGL.WPF

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Works out which of the four positions are marked for the current action. With md 0 it writes
    ''' them to ActMark; with md 1 it writes them as digit characters into FlowActMark. Only a md 0
    ''' call refreshes the display, and while MRun is set a md 0 call does nothing.
    ''' </summary>
    Private Sub SetActMark(md As Integer)

        Dim i As Integer, j As Integer, m As Integer, n As Integer, FormID As Integer, TxtTag1 As Integer
        Dim TagIdx As Integer, AnyTag As Integer, CrtTag As Integer, Tx1 As String = ""
        ' In each marker, character j becomes "1" when position j is referenced; all three start
        ' as "0000".
        Dim TagMarker As String = "0000", SplMarker As String = "0000", BothMarker As String = "0000"
        Dim SplSuit(4) As Integer

        On Error Resume Next

        If MRun = True And md = 0 Then Exit Sub
        ' In SPL mode the code's second digit picks the start text (3) or the end text (4); any
        ' other digit leaves Tx1 empty, so no position is marked.
        If SPLMode Then
            Select Case Mid$(ActCode, 2, 1)
                Case "3"
                    Tx1 = SplitCodeStart
                Case "4"
                    Tx1 = SPLEnds
            End Select
            If Not Tx1 = "" Then
                For i = 1 To 4
                    ' The first two characters of each VTag entry are compared with the
                    ' two-character fields at characters 12, 15, 18 and 21 of the split text; a
                    ' match on any field marks that position.
                    TagIdx = Mid$(VTag(i), 1, 2)
                    For j = 12 To 21 Step 3
                        If CInt(Mid$(Tx1, j, 2)) = TagIdx Then
                            SplSuit(i) = 1
                            Exit For
                        End If
                    Next j
                Next i
            End If
        Else
            FormID = SquForm
            ' An active column 0 or 14 marks all four positions without looking at any tags.
            If ActCol(0) = 2 Or ActCol(14) = 2 Then
                For i = 1 To 4
                    SplSuit(i) = 1
                Next i
            Else
                For i = 1 To 4
                    SplSuit(i) = 0
                Next i
                ' The second code digit indexes ActTag directly. Each digit of that tag string is
                ' folded into 1..4 by subtracting 4 from 5..8, so a tag of "16" marks positions 1
                ' and 2 and gives "1100".
                AnyTag = Mid$(ActCode, 2, 1)
                TxtTag1 = AnyTag
                If AnyTag > 0 Then
                    For j = 1 To Len(ActTag(AnyTag))
                        CrtTag = Mid$(ActTag(AnyTag), j, 1)
                        If CrtTag > 4 Then CrtTag = CrtTag - 4
                        Mid$(TagMarker, CrtTag, 1) = "1"
                        m = m + 1
                    Next j
                End If
                ' The third code digit is mapped back to a tag index: 1, 2, 5 and 6 become 7, 8,
                ' 11 and 12, while 7 and 8 become 9 and 10. Digits 3 and 4 are ignored here, and 0
                ' means no tag.
                AnyTag = Mid$(ActCode, 3, 1)
                If AnyTag > 0 And Not AnyTag = 3 And Not AnyTag = 4 Then
                    Select Case AnyTag
                        Case 1, 2, 5, 6
                            AnyTag = AnyTag + 6
                        Case 7, 8
                            AnyTag = AnyTag + 2
                    End Select
                    For j = 1 To Len(ActTag(AnyTag))
                        CrtTag = Mid$(ActTag(AnyTag), j, 1)
                        If CrtTag > 4 Then CrtTag = CrtTag - 4
                        Mid$(SplMarker, CrtTag, 1) = "1"
                        n = n + 1
                    Next j
                End If
                ' When both digits referenced tags, the result is their intersection, e.g.
                ' TagMarker "1100" and SplMarker "0110" give "0100". When only one did, that
                ' marker is used as it is; when neither did, nothing is marked.
                If m > 0 And n > 0 Then
                    For j = 1 To 4
                        If Mid$(SplMarker, j, 1) = "1" Then
                            If Mid$(TagMarker, j, 1) = "1" Then Mid$(BothMarker, j, 1) = "1"
                        End If
                    Next j
                Else
                    If m > 0 Then BothMarker = TagMarker
                    If n > 0 Then BothMarker = SplMarker
                End If
                For j = 1 To 4
                    If Mid$(BothMarker, j, 1) = "1" Then SplSuit(j) = 1
                Next j
            End If
        End If
        ' md 0 stores numeric flags in ActMark, md 1 stores "0"/"1" characters in FlowActMark, and
        ' any other value stores nothing.
        For j = 1 To 4
            Select Case md
                Case 0
                    ActMark(j) = SplSuit(j)
                Case 1
                    Mid$(FlowActMark, j, 1) = SplSuit(j)
            End Select
        Next j
        ' MarkExceptions runs before the md check for both modes, and it works on ActMark only.
        MarkExceptions(TxtTag1, FormID)

        If md > 0 Then Exit Sub

        ' The refresh depends on FloorMode: 0 and 2 call MarkAsActive, 1 and 3 redraw the 3D view
        ' through DDDUpdate, 4 does both, and other modes skip the refresh.
        If ChkColMark.IsChecked Then
            Select Case FloorMode
                Case 0, 2
                    MarkAsActive(True)
                Case 1, 3
                    DDDUpdate(View1, VScroll, HScroll)
                Case 4
                    DDDUpdate(View1, VScroll, HScroll)
                    MarkAsActive(True)
            End Select
        End If

    End Sub

    ''' <summary>
    ''' For forms 28, 29, 79 and 80, an action digit of 3 or 4 picks one position to emphasise.
    ''' Every position already marked, plus the chosen one, is set to 2; for example, form 29 with
    ''' digit 4 sets ActMark(2) to 2 even if it was 0. Other forms and digits leave ActMark
    ''' unchanged.
    ''' </summary>
    Private Sub MarkExceptions(Act1 As Integer, FormID As Integer)

        Dim Mark1 As Integer, i As Integer

        On Error Resume Next

        If SPLMode Then Exit Sub

        Select Case FormID
            Case 28
                Select Case Act1
                    Case 3
                        Mark1 = 4
                    Case 4
                        Mark1 = 3
                End Select
            Case 29
                Select Case Act1
                    Case 3
                        Mark1 = 1
                    Case 4
                        Mark1 = 2
                End Select
            Case 79, 80
                Select Case Act1
                    Case 3
                        Mark1 = 2
                    Case 4
                        Mark1 = 3
                End Select
        End Select

        If Mark1 > 0 Then
            For i = 1 To 4
                If ActMark(i) > 0 Then ActMark(i) = 2
            Next i
            ActMark(Mark1) = 2
        End If

    End Sub

    ''' <summary>
    ''' Builds the action code from the columns whose value is 2: digit 1 from SelArr, digit 2 from
    ''' columns 1..6, digit 3 from columns 7..12 or 15..16, and digit 4 from columns 13..14. When
    ''' AutoMode is 49 it returns ActCode with no updates.
    ''' </summary>
    Public Function GetActCode(FormID As Integer) As String

        Dim CrtTag As Integer, TargAltTag As Integer, TagIdx As Integer, Alt2Done As Boolean = False, AltTag As Integer = 1
        Dim SplName As Boolean, AltTagSet As Boolean, AutoTag As Integer, DefTag As Integer, CrtPos As Integer, TagCnt As Integer, TagNum As Integer
        Dim WorkCol(17) As Integer, TagName(12) As String, CtAct As String = "", WorkTag(17) As String, SnrName As Boolean

        On Error Resume Next

        If AutoMode = 49 Then Return ActCode

        ' Assigning to the function name sets the return value early, so the Mid$ statements below
        ' can patch single digits of it.
        GetActCode = "0000"
        CrtActName = ""
        AltActs = 0

        ' The work copies let the name matching move the active state between columns without
        ' altering ActCol; WorkTag(17) is never filled and stays empty.
        For CrtTag = 0 To 17
            WorkCol(CrtTag) = ActCol(CrtTag)
        Next CrtTag

        For CrtTag = 0 To 16
            WorkTag(CrtTag) = ActTag(CrtTag)
        Next CrtTag

        ' An active column 1 with an alternate head tag hands its active state to column AltHdTag,
        ' clears its own tag, and starts the later tag scan at column 3. Column 2 with AltSdTag
        ' does the same, and if both apply, the side values end up in TargAltTag and AltActs.
        If WorkCol(1) = 2 And AltHdTag > 0 Then
            WorkCol(1) = 1
            WorkTag(1) = ""
            WorkCol(AltHdTag) = 2
            TargAltTag = 1
            AltActs = 1
            AltTag = 3
        End If
        If WorkCol(2) = 2 And AltSdTag > 0 Then
            WorkCol(2) = 1
            WorkTag(2) = ""
            WorkCol(AltSdTag) = 2
            TargAltTag = 2
            AltActs = 2
            AltTag = 3
        End If
        ' These gates skip the name matching and go straight to building the code in four cases:
        ' no alternate tag, no "TRLS" in ActShort(5) and neither column 11 nor 12 active; column 9
        ' or 10 active; SPL mode; or SelArr above 4 on forms 28, 29, 101 and 102.
        If TargAltTag = 0 And Not ActShort(5) = "TRLS" _
        And Not WorkCol(11) = 2 And Not WorkCol(12) = 2 Then GoTo SnDone
        If WorkCol(9) = 2 Or WorkCol(10) = 2 Then GoTo SnDone
        If SPLMode = True Then GoTo SnDone
        If SelArr > 4 Then
            Select Case FormID
                Case 28, 29, 101, 102
                    GoTo SnDone
            End Select
        End If
        ' When column 3 or 4 is active and the end text from character 13 of GetCtEnds is one of
        ' the listed ends, columns 7 and 8 are dropped from the work copy.
        If WorkCol(3) = 2 Then
            Select Case Mid$(GetCtEnds(FormID, 3), 13)
                Case "CPL FACE", "CPL BACK", "RH BOX", "LH BOX"
                    WorkCol(7) = 0
                    WorkCol(8) = 0
            End Select
        End If
        If WorkCol(4) = 2 Then
            Select Case Mid$(GetCtEnds(FormID, 4), 13)
                Case "SGL FACE", "SGL BACK", "CPL FACE", "CPL BACK"
                    WorkCol(7) = 0
                    WorkCol(8) = 0
            End Select
        End If

        ' TagIdx becomes 1 when column 11 is active, otherwise 2 when column 12 is, otherwise 0;
        ' it is the NameLab value that the tag digits must match.
        For CrtTag = 11 To 12
            If WorkCol(CrtTag) = 2 Then
                TagIdx = CrtTag - 10
                Exit For
            End If
        Next CrtTag
        For CrtTag = 0 To 12
            TagName(CrtTag) = "0000"
        Next CrtTag
        ' AutoTag is the first active column among 1..8. Only when none of those is active does
        ' column 11, or else 12, take its place, which also sets work column 0 to 1 and sets
        ' SplName so any digit may match below.
        For CrtTag = 1 To 8
            If WorkCol(CrtTag) = 2 Then
                AutoTag = CrtTag
                Exit For
            End If
        Next CrtTag
        For CrtTag = 11 To 12
            If WorkCol(CrtTag) = 2 And AutoTag = 0 Then
                WorkCol(0) = 1
                AutoTag = CrtTag
                SplName = True
            End If
        Next CrtTag
        If AutoTag > 0 Then
            TagCnt = 0
            ' A tag longer than two digits turns the name matching off. Otherwise each digit whose
            ' NameLab entry equals TagIdx is written into TagName(AutoTag) at its folded position;
            ' for example, tag "12" with NameLab(1) and NameLab(2) both 1 and TagIdx 1 gives
            ' "1100" and TagCnt 2.
            If Len(WorkTag(AutoTag)) > 2 Then
                TagIdx = 0
                GoTo SnDone
            End If
            For CrtPos = 1 To Len(WorkTag(AutoTag))
                TagNum = Mid$(WorkTag(AutoTag), CrtPos, 1)
                If TagNum > 4 Then TagNum = TagNum - 4
                If NameLab(TagNum) = TagIdx Then
                    Mid$(TagName(AutoTag), TagNum, 1) = NameLab(TagNum)
                    TagCnt = TagCnt + 1
                End If
            Next CrtPos
            ' Two or more matches on a column from 1..8 end the matching with columns 11 and 12
            ' cleared. Otherwise DefTag becomes the first position in TagName(AutoTag) whose digit
            ' equals TagIdx.
            If TagCnt > 1 Then
                If Not AutoTag = 11 And Not AutoTag = 12 Then
                    WorkCol(11) = 1
                    WorkCol(12) = 1
                    Alt2Done = True
                    GoTo SnDone
                End If
            Else
                If AutoTag = 7 Or AutoTag = 8 Then SnrName = True
                If AutoTag = 5 Or AutoTag = 6 Then If ActShort(5) = "TRLS" Then AltTagSet = True
                For CrtPos = 1 To 4
                    If CInt(Mid$(TagName(AutoTag), CrtPos, 1)) = TagIdx Then
                        DefTag = CrtPos
                        Exit For
                    End If
                Next CrtPos
            End If
        End If

        ' Each other nonzero column from AltTag to 8 builds its TagName the same way, but only at
        ' the DefTag position unless SplName is set. A tag longer than two digits sets TagIdx to 0
        ' for the columns that follow.
        For CrtTag = AltTag To 8
            If Not WorkCol(CrtTag) = 0 And Not CrtTag = AutoTag Then
                If Len(WorkTag(CrtTag)) > 2 Then
                    TagIdx = 0
                Else
                    For CrtPos = 1 To Len(WorkTag(CrtTag))
                        TagNum = Mid$(WorkTag(CrtTag), CrtPos, 1)
                        If TagNum > 4 Then TagNum = TagNum - 4
                        If TagNum = DefTag Or SplName = True Then
                            If NameLab(TagNum) = TagIdx Then Mid$(TagName(CrtTag), TagNum, 1) = NameLab(TagNum)
                        End If
                    Next CrtPos
                End If
            End If
        Next CrtTag

        ' The first column among 3..8 whose TagName is not "0000" and equals AutoTag's takes over
        ' the active state from AutoTag, normally clearing columns 11 and 12. Exceptions: "TRLS"
        ' skips columns 5 and 6 when AutoTag is 3 or 4; forms 5, 25, 64 and 65 with AutoTag 1 or 2
        ' keep 11 and 12 and zero TagIdx; an AutoTag of 7 or 8 activates column 3 or 4 and stays
        ' active itself; an AutoTag of 5 or 6 under "TRLS" keeps 11 and 12.
        For CrtTag = 3 To 8
            If Not CrtTag = AutoTag Then
                If Not TagName(CrtTag) = "0000" And Not TagName(AutoTag) = "" Then
                    If CrtTag = 5 Or CrtTag = 6 Then If ActShort(5) = "TRLS" Then If AutoTag = 3 Or AutoTag = 4 Then GoTo NxtTag
                    If TagName(CrtTag) = TagName(AutoTag) Then
                        If AutoTag = 1 Or AutoTag = 2 Then
                            Select Case FormID
                                Case 5, 25, 64, 65
                                    WorkCol(AutoTag) = 1
                                    WorkCol(CrtTag) = 2
                                    TagIdx = 0
                                    Alt2Done = True
                                    GoTo SnDone
                            End Select
                        End If
                        If CrtTag = 3 Or CrtTag = 4 Then
                            If SnrName = True Then
                                WorkCol(CrtTag) = 2
                                WorkCol(11) = 1
                                WorkCol(12) = 1
                                Alt2Done = True
                                GoTo SnDone
                            End If
                            If AltTagSet = True Then
                                TagIdx = 0
                                WorkCol(AutoTag) = 1
                                WorkCol(CrtTag) = 2
                                Alt2Done = True
                                GoTo SnDone
                            End If
                        End If
                        WorkCol(AutoTag) = 1
                        WorkCol(CrtTag) = 2
                        WorkCol(11) = 1
                        WorkCol(12) = 1
                        Alt2Done = True
                        GoTo SnDone
                    End If
                End If
            End If
NxtTag:
        Next CrtTag
        ' No column matched, so with TagIdx 0 an active column 11 or 12 sets the third digit
        ' below.
        TagIdx = 0
SnDone:
        ' The first digit is SelArr plus one; when SelArr is 0 or less, the whole code resets to
        ' "1000".
        If SelArr > 0 Then
            Mid$(GetActCode, 1, 1) = SelArr + 1
        Else
            GetActCode = "1000"
        End If

        ' Digit 2 comes from the first active column among 1..6, e.g. column 4 gives "4"; an
        ' HdSwap other than 0 swaps the digits for columns 1 and 2.
        For CrtPos = 1 To 6
            If WorkCol(CrtPos) = 2 Then
                Select Case CrtPos
                    Case 1
                        If HdSwap = 0 Then
                            Mid$(GetActCode, 2, 1) = "1"
                        Else
                            Mid$(GetActCode, 2, 1) = "2"
                        End If
                    Case 2
                        If HdSwap = 0 Then
                            Mid$(GetActCode, 2, 1) = "2"
                        Else
                            Mid$(GetActCode, 2, 1) = "1"
                        End If
                    Case Else
                        Mid$(GetActCode, 2, 1) = CrtPos
                End Select
                Exit For
            End If
        Next CrtPos

        ' Columns 7 and 8 give digit 3 the values 1 and 2, and columns 9 and 10, checked
        ' afterwards, overwrite it with 7 and 8.
        For CrtTag = 7 To 8
            If WorkCol(CrtTag) = 2 Then Mid$(GetActCode, 3, 1) = CrtTag - 6
        Next CrtTag
        For CrtTag = 9 To 10
            If WorkCol(CrtTag) = 2 Then Mid$(GetActCode, 3, 1) = CrtTag - 2
        Next CrtTag

        ' With TagIdx 0, an active column 11 or 12 gives 5 or 6 and skips columns 15 and 16;
        ' otherwise those give 3 or 4. Digit 4 is 1 or 2 for columns 13 and 14.
        If TagIdx = 0 Then
            For CrtTag = 11 To 12
                If WorkCol(CrtTag) = 2 Then
                    Mid$(GetActCode, 3, 1) = CrtTag - 6
                    GoTo DirDone
                End If
            Next CrtTag
        End If

        For CrtTag = 15 To 16
            If WorkCol(CrtTag) = 2 Then
                Mid$(GetActCode, 3, 1) = CrtTag - 12
                Exit For
            End If
        Next CrtTag
DirDone:
        For CrtTag = 13 To 14
            If WorkCol(CrtTag) = 2 Then
                Mid$(GetActCode, 4, 1) = CrtTag - 12
                Exit For
            End If
        Next CrtTag

        ' These tests use the original ActCol. A third digit of 1 or 2 while original columns 7
        ' and 8 are inactive can only come from the substitutions above, and with column 11 or 12
        ' selected the code is handed to AltGetActCode instead. The same happens when column 3
        ' plus 7 or 8 was selected but the code ends in "300". These early returns skip the label
        ' and ActTag updates below.
        If ActCol(11) = 2 Or ActCol(12) = 2 Then
            If Not ActCol(7) = 2 And Not ActCol(8) = 2 Then
                If Mid$(GetActCode, 3, 1) = "1" Or Mid$(GetActCode, 3, 1) = "2" Then
                    Return AltGetActCode(FormID)
                End If
            End If
        End If

        If ActCol(3) = 2 And ActCol(7) = 2 Or ActCol(3) = 2 And ActCol(8) = 2 Then
            If Right$(GetActCode, 3) = "300" Then Return AltGetActCode(FormID)
        End If

        ' In CP mode a digit 2 of "0" becomes 1 for the listed forms and 3 for the others, before
        ' the CP action name and raw code are shown.
        If CPMode Then
            If Mid$(GetActCode, 2, 1) = "0" Then
                Select Case FormID
                    Case 2, 4, 208, 226, 227, 280
                        Mid$(GetActCode, 2, 1) = "1"
                    Case Else
                        Mid$(GetActCode, 2, 1) = "3"
                End Select
            End If
            LbKeyAct.Content = CPGetActName(Mid$(GetActCode, 2))
            LbCPInfo.Content = GetActCode
        Else
            LbKeyAct.Content = UCase$(CrtActName)
        End If

        ' The action name joins the ActShort entries of each originally active column 1..16. When
        ' an alternate tag was used, columns 1 and 2 show ActShort(AltActs) instead; with no
        ' active column the name is "ALL ".
        CrtActName = ""
        For AutoTag = 1 To 16
            If ActCol(AutoTag) = 2 Then
                If AutoTag = 1 Or AutoTag = 2 Then
                    If AltActs > 0 Then
                        CrtActName = CrtActName + ActShort(AltActs) + " "
                    Else
                        CrtActName = CrtActName + ActShort(AutoTag) + " "
                    End If
                Else
                    CrtActName = CrtActName + ActShort(AutoTag) + " "
                End If
            End If
        Next AutoTag
        CrtActName = Trim(CrtActName)
        If CrtActName = "" Then CrtActName = "ALL "

        ' The alternate tag string is copied into ActTag(1) or ActTag(2), so the change stays in
        ' the shared tag table after this call.
        If TargAltTag > 0 Then
            If TargAltTag = 1 Then
                ActTag(1) = ActTag(AltHdTag)
            Else
                ActTag(2) = ActTag(AltSdTag)
            End If
        End If
        LabAct.Content = GetActCode
        LbActCode.Content = GetActCode

        If CPMode Then
            If Mid$(GetActCode, 2, 1) = "0" Then
                Select Case FormID
                    Case 2, 4, 208, 226, 227, 280
                        Mid$(GetActCode, 2, 1) = "1"
                    Case Else
                        Mid$(GetActCode, 2, 1) = "3"
                End Select
            End If
            LbKeyAct.Content = CPGetActName(Mid$(GetActCode, 2))
            LbCPInfo.Content = GetActCode
        Else
            LbKeyAct.Content = UCase$(CrtActName)
        End If

        Return GetActCode

    End Function

End Class
