Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class MainWindow
    Inherits Window

#Region "NewCode"


    Private Sub HexSetActMark()
        'Sets ActMark() according to the rotation and gender in ActCode, then marks the active dancers
        'ActMark() settings: 0 = not active, 1 = active
        On Error GoTo L7  'This may be temporary. But, so far I have found no reason for the program to crash.
        ' Marks are left unchanged while a macro is running.
        If MRun Then Exit Sub  'So as not to change TP keyboard if it is running
        Dim RotType As Integer, GenType As Integer, ColType As Integer
        Dim DInd As Integer, i As Integer, k As Integer, TagInd As Integer
        Dim RotLen As Integer, MaxLen As Integer
        ' Character 2 of ActCode is the rotation digit and character 3 is the gender digit. Both
        ' are single digits, so ColType is 0 only when neither is selected.
        RotType = CInt(Mid$(ActCode, 2, 1)) : GenType = CInt(Mid$(ActCode, 3, 1))
        ColType = RotType + GenType

        If ColType = 0 Then 'No active is selected, so mark all actives as available (1)
            For i = 1 To 6
                ActMark(i) = 1
            Next
        Else
            'Clear all actives to 0 before remarking
            For i = 1 To 6
                ActMark(i) = 0
            Next

            If RotType > 0 Then
                For k = 1 To Len(HexATag(RotType))  'include only actives able to do this rotation
                    'At this point, HexATag(RotType) will be a string of active position indexes (not numbers)
                    DInd = CInt(Mid$(HexATag(RotType), k, 1))
                    ActMark(DInd) = 1
                Next
            End If

            If GenType > 0 Then
                'A gender is already selected, so match marked actives (previous code) against namelabs
                For i = 1 To 6
                    If ActMark(i) = 1 Then
                        Select Case GenType
                            Case 5, 6
                                ' GenType 5 keeps NameLab value 1 and GenType 6 keeps NameLab
                                ' value 2.
                                If NameLab(i) <> GenType - 4 Then ActMark(i) = 0
                            Case 1, 2, 7, 8
                                'Select Actives with same or complement position
                                If GenType < 3 Then TagInd = GenType + 6 Else TagInd = GenType + 2
                                MaxLen = Len(HexATag(TagInd))
                                For RotLen = 1 To MaxLen
                                    DInd = CInt(Mid$(HexATag(TagInd), RotLen, 1))
                                    If DInd = i Then Exit For
                                Next
                                ' If the loop ends without Exit For, RotLen is MaxLen+1, which
                                ' means i is not in the list. An empty tag (MaxLen 0) always
                                ' clears the mark.
                                If RotLen > MaxLen Then ActMark(i) = 0
                        End Select
                    End If
                Next
            End If

            If RotType = 0 And GenType > 0 Then
                Select Case GenType
                    Case 5, 6 'Spots or Points were selected (namelabs)
                        For i = 1 To 6
                            If NameLab(i) = GenType - 4 Then ActMark(i) = 1
                        Next
                    Case 1, 2, 7, 8  'Gender was selected
                        If GenType < 3 Then
                            ' Gender 1 or 2 reads HexATag(7) or HexATag(8), and position 7 or 8
                            ' reads HexATag(9) or HexATag(10). Each tag is a string of
                            ' single-digit dancer indexes from 1 to 6.
                            DInd = GenType + 6                           'DInd holds position index
                        Else
                            DInd = GenType + 2
                        End If
                        For k = 1 To Len(HexATag(DInd))   'if only gender selected, set all active dancers of that gender
                            i = CInt(Mid$(HexATag(DInd), k, 1))
                            ActMark(i) = 1
                        Next
                End Select
            End If
        End If

        MarkAsActive(True)
        Exit Sub
L7:
        ' On any error, only the failing statement is skipped and execution carries on with the
        ' next one.
        Resume Next
    End Sub
    Private Sub HexCTSetActMark()
        'Creates a 5 element boolean array and uses this to mark ActMark() according to CTCode
        On Error GoTo L7  'This may be temporary. But, so far I have found no reason for the program to crash.
        ' The bounds are 0 to 4, and only 1 to 4 are used, one per CT position.
        Dim CTAct(4) As Boolean, p As Integer, m1 As Integer
        Dim RotType As Integer, GenType As Integer, ColType As Integer
        Dim LoopTo As Integer, DInd As Integer, k As Integer
        Dim RotLen As Integer, RIndex As Integer
        ' ActMark is cleared first so that only dancers reached through CTIndices end up marked.
        For k = 1 To 6
            ActMark(k) = 0
        Next
        RotType = CInt(Mid$(CTCode, 2, 1)) : GenType = CInt(Mid$(CTCode, 3, 1))
        ColType = RotType + GenType
        If ColType = 0 Then 'No active is selected, so mark all actives as available
            For k = 1 To 4
                CTAct(k) = True
            Next k
        Else
            If RotType > 0 Then
                For p = 1 To Len(HexCTag(RotType))  'include only actives able to do this rotation
                    'At this point, HexCTag(RotType) will be a string of CT indexes (not numbers)
                    DInd = CInt(Mid$(HexCTag(RotType), p, 1))
                    CTAct(DInd) = True
                Next
            End If
            If GenType > 0 Then
                'A gender is already selected, so match marked actives (previous code) against namelabs
                For k = 1 To 4
                    If CTAct(k) Then
                        Select Case GenType
                            Case 5, 6
                                If CTNameLab(k) <> GenType - 4 Then CTAct(k) = False
                            Case 1, 2, 7, 8  'If gender was selected
                                If GenType < 3 Then
                                    RIndex = GenType + 6
                                Else
                                    RIndex = GenType + 2
                                End If
                                LoopTo = Len(HexCTag(RIndex))
                                For RotLen = 1 To LoopTo
                                    DInd = CInt(Mid$(HexCTag(RIndex), RotLen, 1))
                                    If DInd = k Then Exit For
                                Next
                                If RotLen > LoopTo Then CTAct(k) = False
                        End Select
                    End If
                Next
            End If

            If RotType = 0 And GenType > 0 Then
                Select Case GenType
                    Case 5, 6
                        For k = 1 To 4
                            If CTNameLab(k) = GenType - 4 Then CTAct(k) = True
                        Next
                    Case 1, 2, 7, 8  'Gender was selected
                        If GenType < 3 Then
                            RIndex = GenType + 6
                        Else
                            RIndex = GenType + 2
                        End If
                        'if only gender selected, set all active dancers of that gender
                        For m1 = 1 To Len(HexCTag(RIndex))
                            DInd = CInt(Mid$(HexCTag(RIndex), m1, 1))
                            CTAct(DInd) = True
                        Next
                End Select
            End If
        End If
        For k = 1 To 4
            If CTAct(k) Then
                ' CTIndices values above 6 fold onto dancers 1 to 6. For example, 9 marks dancer
                ' 3. Only CTIndices 1 to 4 are read here.
                If CTIndices(k) < 7 Then
                    ActMark(CTIndices(k)) = 1
                Else
                    ActMark(CTIndices(k) - 6) = 1
                End If
            End If
        Next

        MarkAsActive(True)
        ' The outline is drawn after MarkAsActive has applied the new marks.
        HexCTOutline(True)
        Exit Sub
L7:
        Resume Next
    End Sub
    Private Sub HexZOn(ByVal id As Integer)
        'Id: 0: To start Formations; 1: Hex Active Call; 2: CT Active Call
        On Error GoTo L0
        Select Case id
            Case 0
                GrdZActives.Visibility = Visibility.Hidden
                GrdHexZForm.Visibility = Visibility.Hidden
                HexZStarted = False : HexSLab4.Visibility = Visibility.Hidden : HexSLab5.Visibility = Visibility.Hidden
                ' The colours are reset before HexSyncLabs so the labels redraw as unselected.
                HexSCol(4) = 1 : HexSCol(5) = 1 : HexSCol(6) = 1  'Give default unselected colors to Formation labels
                HexSyncLabs("S")
            Case 1
                HexSLab3.Visibility = Visibility.Visible : HexSLab4.Visibility = Visibility.Visible
                HexSLab5.Visibility = Visibility.Visible : HexSLab6.Visibility = Visibility.Visible
                HexSCol(4) = 1 : HexSCol(5) = 1 : HexSCol(6) = 1 : HexSCol(7) = 1
                HexSyncLabs("S")
            Case 2
                GrdCTActives.Visibility = Visibility.Hidden : GrdZActives.Visibility = Visibility.Visible
                GrdHexZForm.Visibility = Visibility.Visible
        End Select
        Exit Sub
    L0:
        Resume Next
    End Sub

    Private Sub HexZStart()
        'Sets Form Routine using stored forms, starting with Active Form
        Dim dad As OleDbDataAdapter, dsZeeForms As DataSet, sSql As String
        Dim kol As Integer, Zcode As String
        On Error GoTo L0
        ' This runs only for HexMode 0 or 1.
        If HexMode > 1 Then Exit Sub
        SetLabCol("HexSLab", 1, 9) : SetLabCol("HexSLab", 2, 9)
        dsZeeForms = New DataSet : sSql = ""
        sSql = "SELECT FormID, ZCode FROM HexForms WHERE FormID = ?;"
        dad = New OleDbDataAdapter(sSql, Connection)
        ' OLE DB binds ? placeholders by position and ignores the parameter name, so the order of
        ' added parameters must match the order of the placeholders.
        dad.SelectCommand.Parameters.AddWithValue("@FormID", HexForm)
        dad.Fill(dsZeeForms, "Forms")
        'Check for value
        If IsNothing(dsZeeForms.Tables("Forms").Rows(0).Item(1)) Then Exit Sub
        Zcode = dsZeeForms.Tables("Forms").Rows(0).Item(1).ToString
        If Len(Zcode) = 0 Then Exit Sub
        ' LastZHexForm changes only once a non-empty ZCode has been read.
        LastZHexForm = HexForm

        'Fill HexSLab4 (Next Form) according to Code (first formation) in ZCode
        HexSLab4.Uid = Mid$(Zcode, 1, 3)
        ' ZCode characters 1-3 are the next form ID, 5-7 the form name, 9-11 the prior form ID,
        ' 13-14 the prior tag and 16-19 the next tag. An ID of "000" gives colour 0.
        If Val(Mid$(Zcode, 1, 3)) = 0 Then HexSCol(4) = 0 Else HexSCol(4) = 1
        HexSCol(2) = HexSCol(4)
        HexSLab4.Tag = Mid$(Zcode, 16, 4)

        'Fill HexSLab5 (Prior Form) according to Code (second formation) in ZCode
        HexSLab5.Uid = Mid$(Zcode, 9, 3)
        If Val(Mid$(Zcode, 9, 3)) = 0 Then HexSCol(5) = 0 Else HexSCol(5) = 1
        HexSCol(6) = HexSCol(5) : HexSCol(1) = HexSCol(5)
        HexSLab5.Tag = Mid$(Zcode, 13, 2)

        'Set unique formation labels for first active position, form name, and form definition letters
        HexZFormLab4.Content = "" : HexZFormLab4.Tag = "" : HexZFormLab4.Uid = "0"
        HexZFormLab5.Content = "" : HexZFormLab5.Tag = ""
        GrdHexZForm.Tag = Mid$(Zcode, 5, 3)  'All forms in selected zSeq have same form name

        HexZStarted = False  'reset
        ' Indices 1, 2, 6 and 14 keep their colours, while every other zone colour is reset to 0.
        For kol = 0 To 15
            Select Case kol
                Case 1, 2, 6, 14
                Case Else
                    HexZCol(kol) = 0
            End Select
        Next

        HexArkLab2.Background = GetColor(0)
        For kol = 1 To 6 : ActMark(kol) = 0 : Next  'Reset ActMark() to zero

        'Sync Labels to color changes made
        HexSyncLabs("")
        HexZOn(1)
        Exit Sub
L0:
        Resume Next
    End Sub
    Public Sub SyncZoneLabels()
        'Syncs zone active label colors with HexCCol() and sets label visibility for HexMode
        On Error GoTo L0

        Dim SrchLab As System.Windows.Controls.Label, kol As Integer

        For kol = 1 To 15
            Select Case kol
                Case 1, 2, 6, 14
                Case Else
                    HexZCol(kol) = HexCCol(kol)
                    ' A label missing from the grid's name scope gives Nothing. The next line then
                    ' fails and is skipped.
                    SrchLab = CType(GrdZActives.FindName("HexZLab" & kol), System.Windows.Controls.Label)
                    SrchLab.Visibility = Visibility.Visible
            End Select
        Next

        HexArkLab2.Background = HexArkLab0.Background  'Same Background
        HexZCol(20) = HexCCol(20)  'Arrows Color
        ' Index 14 is skipped by the loop, so it is cleared here explicitly.
        HexZCol(14) = 0
        Select Case HexMode
            Case 4
                HexSLab3.Visibility = Visibility.Hidden
                HexZLab2.Visibility = Visibility.Visible : HexZCol(2) = 2 'set this active green (selected) by resetting color to 2
                HexSLab6.Visibility = Visibility.Visible : HexZLab5.Visibility = Visibility.Hidden
                'Set label to CT instead of Hex
                HexZLab3.Content = "CT"
            Case 5
                HexSLab6.Visibility = Visibility.Hidden : HexZLab7.Visibility = Visibility.Visible : HexSCol(7) = 2
                HexSLab3.Visibility = Visibility.Visible : HexZLab4.Visibility = Visibility.Hidden
                HexZLab3.Visibility = Visibility.Hidden
        End Select
        HexSyncLabs("")
        Exit Sub
L0:
        Resume Next
    End Sub

    Public Sub HexZMarkActs(Act As Boolean)
        'Added for ZCTC() as part of actives setup
        On Error Resume Next
        MarkAsActive(Act)
    End Sub

    Public Sub HexZCancel()
        'Cancels the HexZForm setup and tries to return to the last known Rectangle Formation
        Dim i As Integer, DoneVal As Integer
        On Error GoTo L0
        ' Only modes 4 and 5 have a split formation to undo.
        If HexMode > 3 Then  'See if currently has correct form for target form name
            ' 3333 asks HexZGetFormation to check the target form, and a reply of 4444 means the
            ' current form already matches.
            MsgCode = 3333  'Return target form
            HexZGetFormation()
            Select Case MsgCode
                Case Is = 4444
                    MsgCode = 0
                    Exit Sub
                Case Else
                    Msg = "Unresolved Split Formation. Do you want to go back to the last known Rectangle Formation?"
                    CallMessage(2, 12, 3, "HexZCancel", "")
                    If MsgCode = 3 Then Exit Sub  'Do Not Reset Origin Formation
                    MsgCode = 0
            End Select
            RoutBackup()  'Reverse to last listbox item before HexZeeStart
            Select Case LstRoutine.Items.Count
                Case 2
                    DoneVal = 1
                Case Else  'Reverse ListBox until last HexZForm Routine that decodes as a Rectangle/Square formation was found
                    ' The search runs down from the item before the selection and never checks
                    ' item 0. A 4th tag character of "H" marks a rectangle formation.
                    For i = LstRoutine.SelectedIndex - 1 To 1 Step -1 'use selected index so that search starts at first item not already changed
                        If Mid(CType(LstRoutine.Items.Item(i), ListItem).ListItemTag, 4, 1) = "H" Then
                            DoneVal = i
                            Exit For
                        End If
                    Next
            End Select
            ' If no rectangle item is found, the square is reset.
            If DoneVal = 0 Then
                ResetSquare()
            Else
                LstRoutine.SelectedIndex = DoneVal + 1  'Reset Listbox index to after HexZform ended
            End If
        End If
        Exit Sub
L0:
        Resume Next
    End Sub

    Public Sub HexZInitRoutine(ByVal LInd As Integer)
        'LInd is the index of the LstRoutine item whose ListItemTag holds the formation orientation,
        ' center offset and active codes used to set up the formation routine.
        Dim RoutTag As String, A As String, HCode As String, Dancer As Integer
        Dim TopOff As Integer, LeftOff As Integer, BlockFlip As Integer, ID As Integer
        Dim rzStr As String = "", p As Integer, m As Integer
        Dim SetCode As String = "", Facing As Integer, FormStr As String
        Dim dad As OleDbDataAdapter, dsZeeForms As DataSet, sSql As String
        Dim DcPairs As String
        RoutTag = "" : A$ = "" : HCode = "" : DcPairs = "" : dsZeeForms = New DataSet : sSql = ""

        On Error GoTo L0  'Added since VBHexZeeClick was generating an error.
        ' This reads the item after LInd. An "H" or "W" in its 4th character marks the routine's
        ' end block with colour 1; otherwise the colour is 2.
        Select Case Mid$(CType(LstRoutine.Items.Item(LInd + 1), ListItem).ListItemTag, 4, 1)
            Case "H", "W"
                HexZEnds = True : HexZCol(0) = 1
            Case Else
                HexZEnds = False : HexZCol(0) = 2
        End Select

        RoutTag = CType(LstRoutine.Items.Item(LInd), ListItem).ListItemTag
        ' Character 5 of the routine tag is HexMode. The code below acts only on modes 4 and 5.
        HexMode = CInt(Mid$(RoutTag, 5, 1))
        'DcPairs used for Listblock tag
        DcPairs = Mid$(RoutTag, 16, 16)

        'Tag for the first formation block
        SetCode = ""
        For p = 1 To 4
            ' Even characters of DcPairs are rotation codes. Only the first four pairs feed the
            ' label colour code.
            A$ = Mid$(DcPairs, p * 2, 1)
            rzStr = HexGetRotName(A$)

            'This tag code is to set the color of the hex active label
            SetCode = SetCode & Mid$(rzStr, 1, 1)
        Next
        ' The tag is 21 characters from the routine tag plus 4 rotation letters. Characters 1-3
        ' are the form ID, 4 is CTArr, 5 is CTFlip and 6-21 are the 16-character dancer/rotation
        ' pairs.
        rzStr = Mid$(RoutTag, 11, 21) & SetCode
        HexZFormLab4.Tag = rzStr
        'Set color code for the first position
        If CInt(Mid$(rzStr, 1, 3)) > 0 Then HexSCol(4) = 1 Else HexSCol(4) = 0

        'Tag for the second formation block
        DcPairs = Mid$(RoutTag, 37, 16)
        SetCode = ""
        For p = 1 To 4
            A$ = Mid$(DcPairs, p * 2, 1)
            rzStr = HexGetRotName(A$)

            'This tag code is to set the color of the hex active label
            SetCode = SetCode & Mid$(rzStr, 1, 1)
        Next
        rzStr = Mid$(RoutTag, 32, 21) & SetCode
        HexZFormLab5.Tag = rzStr
        'Set color code for the first position
        If CInt(Mid$(rzStr, 1, 3)) > 0 Then HexSCol(5) = 1 Else HexSCol(5) = 0
        HexSCol(6) = HexSCol(5) : HexSCol(7) = HexSCol(5)

        HexSActLabelClick(HexMode, False)  ' Sets FormLab colors if no active is clicked.

        'If macro is running, CTArr, CTFlip, and CTIndices() are taken from the formation tags
        If MRun Then
            Select Case HexMode
                Case 4
                    CTArr = CInt(Mid$(HexZFormLab4.Tag.ToString, 4, 1))
                    CTFlip = CInt(Mid$(HexZFormLab4.Tag.ToString, 5, 1))
                    DcPairs = Mid$(HexZFormLab4.Tag.ToString, 6, 16)
                Case 5
                    CTArr = CInt(Mid$(HexZFormLab5.Tag.ToString, 4, 1))
                    CTFlip = CInt(Mid$(HexZFormLab5.Tag.ToString, 5, 1))
                    DcPairs = Mid$(HexZFormLab5.Tag.ToString, 6, 16)
            End Select
            For p = 1 To 8
                CTIndices(p) = 0
                ' Odd characters are dancer codes, and "0" leaves that CT slot at 0.
                A$ = Mid$(DcPairs, p * 2 - 1, 1)
                If A$ <> "0" Then CTIndices(p) = HexGetDancer(A$)
            Next
        End If

        If Not MRun Then
            Dancer = 0
            For m = 4 To 5
                ' CTForm and CTIndices are taken only from the block that matches HexMode. The
                ' other block is still positioned.
                If m = HexMode Then
                    Select Case m
                        Case 4
                            CTForm = CInt(Mid$(HexZFormLab4.Tag.ToString, 1, 3))
                        Case 5
                            CTForm = CInt(Mid$(HexZFormLab5.Tag.ToString, 1, 3))
                    End Select
                End If
                Select Case m
                    Case 4
                        ID = CInt(Mid$(HexZFormLab4.Tag.ToString, 1, 3))
                        BlockFlip = CInt(Mid$(HexZFormLab4.Tag.ToString, 5, 1))
                        DcPairs = Mid$(HexZFormLab4.Tag.ToString, 6, 16)
                    Case 5
                        ID = CInt(Mid$(HexZFormLab5.Tag.ToString, 1, 3))
                        BlockFlip = CInt(Mid$(HexZFormLab5.Tag.ToString, 5, 1))
                        DcPairs = Mid$(HexZFormLab5.Tag.ToString, 6, 16)
                End Select
                LeftOff = 0 : TopOff = 0
                'Set center offsets for the first formation block
                If m = 4 Then
                    ' Only the first block (m = 4) gets a centre offset, and the second block is
                    ' placed with zero offset. The two digits are hundreds, so "03" gives 300, and
                    ' a "-" sign reverses it.
                    LeftOff = CInt(Mid$(RoutTag, 56, 2)) * 100
                    Select Case Mid$(RoutTag, 54, 2)
                        Case "L+" : LeftOff = LeftOff
                        Case "L-" : LeftOff = LeftOff * -1
                        Case "T+" : TopOff = LeftOff : LeftOff = 0
                        Case "T-" : TopOff = LeftOff * -1 : LeftOff = 0
                    End Select
                End If
                dsZeeForms = New DataSet
                sSql = "SELECT * FROM Formations WHERE FormID = ?;"
                dad = New OleDbDataAdapter(sSql, Connection)
                dad.SelectCommand.Parameters.AddWithValue("@FormID", ID)
                dad.Fill(dsZeeForms, "Forms")
                For p = 1 To 8
                    If m = HexMode Then CTIndices(p) = 0
                    A$ = Mid$(DcPairs, p * 2 - 1, 1)
                    If A$ <> "0" Then
                        Dancer = HexGetDancer(A$)
                        If m = HexMode Then CTIndices(p) = Dancer
                        ' Columns 1 to 8 of the Formations row hold one dancer each. Characters
                        ' 1-4 are X, 5-8 are Y and 9-10 are facing, and the code adds 1000 to each
                        ' coordinate.
                        FormStr = dsZeeForms.Tables("Forms").Rows(0).Item(p).ToString
                        Facing = CInt(Mid$(FormStr, 9, 2))
                        Select Case BlockFlip
                            Case 0, 2
                                VLeft(Dancer) = CInt(Mid$(FormStr, 1, 4)) + 1000
                                ' 3500 is treated as the centre line. A positive offset moves
                                ' dancers on each side outward and a negative one moves them
                                ' inward.
                                If VLeft(Dancer) < 3500 Then
                                    VLeft(Dancer) = VLeft(Dancer) - LeftOff
                                Else
                                    VLeft(Dancer) = VLeft(Dancer) + LeftOff
                                End If
                                VTop(Dancer) = CInt(Mid$(FormStr, 5, 4)) + 1000
                                If VTop(Dancer) < 3500 Then
                                    VTop(Dancer) = VTop(Dancer) - TopOff
                                Else
                                    VTop(Dancer) = VTop(Dancer) + TopOff
                                End If
                            Case 1, 3
                                VLeft(Dancer) = CInt(Mid$(FormStr, 5, 4)) + 1000
                                If VLeft(Dancer) < 3500 Then
                                    VLeft(Dancer) = VLeft(Dancer) - LeftOff
                                Else
                                    VLeft(Dancer) = VLeft(Dancer) + LeftOff
                                End If
                                ' CTFlip 1 or 3 turns the stored form a quarter turn: left takes
                                ' the stored Y and top becomes 4400 minus the stored X. For
                                ' example X=1200, Y=800 gives left 1800 and top 4200.
                                VTop(Dancer) = 4400 - CInt(Mid$(FormStr, 1, 4)) + 1000
                                If VTop(Dancer) < 3500 Then
                                    VTop(Dancer) = VTop(Dancer) - TopOff
                                Else
                                    VTop(Dancer) = VTop(Dancer) + TopOff
                                End If
                                ' Facing is counted in 32 steps, so adding 8 is a quarter turn, in
                                ' step with the position swap. For example, 28 becomes 36, which
                                ' wraps to 4.
                                Facing = Facing + 8
                                If Facing > 31 Then Facing = Facing - 32
                        End Select
                        rzStr = HexGetRotName(Mid$(DcPairs, p * 2, 1))
                        ' VTag is the two-character rotation name followed by a two-digit facing.
                        ' For example, "12" with facing 4 gives 1204.
                        VTag(Dancer) = CInt(Mid$(rzStr, 1, 2) & Format(Facing, "00"))
                        ExDancer(Dancer) = CInt(Mid$(rzStr, 1, 2))
                    End If
                Next
            Next
            MarkAsActive(False)
        End If

        HexCTGetActives()

        HexArkySet(False)

        ' HexArkySet(False) runs a second time when character 6 of the tag is not "0".
        If Mid$(RoutTag, 6, 1) <> "0" Then HexArkySet(False)

        HCode = HexGetBinary(CInt(Mid$(RoutTag, 7, 4)))
        ' HexGetBinary's digits are spread out with zeros at positions 2, 3, 7 and 15, so the loop
        ' below never sets HexCCol(6) or HexCCol(14). This matches the indices 1, 2, 6 and 14 that
        ' the zone loops skip. HCode needs at least 12 characters, and its first digit is never
        ' read.
        A$ = Mid$(HCode, 1, 1) & "00" & Mid$(HCode, 2, 3) & "0" & Mid$(HCode, 5, 7) & "0" & Mid$(HCode, 12, 1)
        HexCActClick(17, False)
        For m = 3 To 15
            ' Character m+1 of A$ drives HexCCol(m). A "1" sets colour 2 (selected) and a "0"
            ' leaves the value as it was.
            If Mid$(A$, m + 1, 1) = "1" Then HexCCol(m) = 2
        Next
        CTCode = HexCTGetCode()  'Set active code for current active

        ' This must follow the HexCCol loop, because it copies HexCCol into HexZCol.
        SyncZoneLabels()
        HexZOn(1)

        ' The selected block gets colour 2. Label 6 follows label 5 and label 3 follows label 4.
        HexSCol(HexMode) = 2
        HexSCol(6) = HexSCol(5) : HexSCol(3) = HexSCol(4)
        HexSyncLabs("")
        ' LastListCalls is cleared so that ListCalls(0) adds a fresh last item.
        LastListCalls = ""
        ListCalls(0)  'Adds new last item on list with current Calls$() array
        Exit Sub
L0:
        Resume Next
    End Sub

#End Region

End Class
