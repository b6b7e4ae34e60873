' ListCalls works out which formation to show from the current mode state. It skips the rebuild
' when a signature of that state matches the previous run; otherwise it clears the call lists and
' labels. It then lights the six general labels through SetGenLabels and adds fixed key-list
' entries. Next it reads every move row for the formation, filters each one, scores it with
' CheckActs and hands it to SetCallLabels, which colours and tags the grid label, adds the call to
' the key list and, in layout 2, to the extra or customize lists. Split calls are added afterwards
' when a split formation exists outside SPLMode. LastFormId, LastHexMode and LastListCalls persist
' between calls to support refreshes and the skip check.
Imports System.Data.OleDb
Imports System.Speech.Synthesis
Imports System.Speech.Synthesis.TtsEngine
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Partial Public Class MainWindow

    Inherits Window

#Region "Variables"
    ''' <summary>
    ''' Formation used by the last rebuild; a SetID of -1 reuses it, falling back to formation 2
    ''' while it is still 0.
    ''' </summary>
    Private LastFormId As Integer
    ''' <summary>
    ''' HexMode at the last rebuild; SetListLabels runs only when HexMode differs from it, and since
    ''' it starts at 0 a first run in HexMode 0 does not reset the labels.
    ''' </summary>
    Private LastHexMode As Integer

#End Region

#Region " User-defined Subs "

    ''' <summary>
    ''' SetID -1 means refresh, 0 means formation change, and any other value is taken as the
    ''' formation ID; SetID is ignored when HexMode is -1 and a Z mode is active.
    ''' </summary>
    Private Sub ListCalls(ByVal SetID As Integer)

        'lists all available calls and top level concepts in various places
        'based on current formation and other criteria

        Dim Fm As Integer
        Dim FormID As Integer
        Dim SPLFormID As Integer
        Dim SPL As Integer
        Dim CallID As Integer
        Dim CatID As Integer
        Dim Result As Integer
        Dim AdpMoves As OleDbDataAdapter
        Dim dsMoves As New DataSet
        Dim CT As String = ""
        Dim i As Integer
        Dim SPLList As String = ""
        Dim Sql As String = ""
        Dim GLab As Label = Nothing
        Dim CombID As Integer

        On Error GoTo ErrorHandler
        FromYList = False
        ' Nothing is rebuilt while MRun is set and MStop is not, or while RevSilent is set.
        If Not MStop And MRun Then Exit Sub
        If RevSilent Then Exit Sub
        ' In square mode with a Z mode active, the formation comes from the Z-mode fields, and
        ' CSpl also clears IsArky.
        If HexMode = -1 And ZMode > 0 Then
            Select Case ZMode
                Case CallMode.ZRot : FormID = ZForm
                Case CallMode.MRot : FormID = MForm
                Case CallMode.CSpl : FormID = ZForm : IsArky = False
                Case Else : FormID = SquForm
            End Select
        Else
            Select Case SetID
                Case -1 'this is an update call
                    If LastFormId = 0 Then FormID = 2 Else FormID = LastFormId
                Case 0 'this is a formation change
                    Select Case HexMode
                        ' IsArky is refreshed from ActCol(17) only on a square-mode formation
                        ' change.
                        Case -1 : FormID = SquForm : If ActCol(17) = 2 Then IsArky = True Else IsArky = False
                        Case 0, 1 : FormID = HexForm
                        Case Else : FormID = CTForm
                    End Select
                Case Else
                    FormID = SetID
            End Select
        End If
        ' Signature of every input that affects the result, ending with the first letters of
        ' YBlock, AsymIsOn() and IsArky (e.g. "TFF"); an input left out of this string will not
        ' trigger a refresh when it changes.
        CT = FormID & " " & SquForm & " " & HexForm & " " & CTForm & " " & ZForm & " " & MForm & " "
        CT &= HexMode + 1 & " " & CrtMode & " " & ActCode & " " & CTCode & " " & ZMode & " "
        CT &= Mid(YBlock.ToString, 1, 1) & Mid(AsymIsOn().ToString, 1, 1) & Mid(IsArky.ToString, 1, 1)
        If CT = LastListCalls Then Exit Sub
        LastListCalls = CT
        If Not HexMode = LastHexMode Then
            SetListLabels()
            LastHexMode = HexMode
        End If
        ' Stored only after the signature check, so a skipped run leaves the remembered formation
        ' unchanged.
        LastFormId = FormID
        ExList.Clear()
        CustList.Clear()
        ClearCallList()
        KeyList.Clear()
        ClearKeyFields(1)
        RefreshToolTips()
        ResetCallLabels()
        UnMarkLastLab()
        ' In CT modes these formations exit after the clearing above, so they show no calls.
        If HexMode > 1 Then
            Select Case FormID
                Case 295, 296, 299, 301, 305, 307, 308, 309, 310, 311, 312, 313, 314, 315, 316, 356, 357, 360 : Exit Sub
            End Select
        End If
        ' The second character of ActCode selects the split side: "3" gives SPL 2 and "4" gives
        ' SPL 1; otherwise SPL stays 0 and all split work is skipped.
        If HexMode = -1 And SplitOn Then
            If Mid(ActCode, 2, 1) = "3" Then SPL = 2
            If Mid(ActCode, 2, 1) = "4" Then SPL = 1
        End If
        If SPL > 0 Then
            SPLFormID = SPLGetFormation(SPL, False, True)
            ' In SPLMode the main query reads the split formation's moves directly; otherwise its
            ' calls are added after the main loop.
            If SPLMode And SPLFormID > 0 Then FormID = SPLFormID
            SetGenLabels(FormID, True)
        Else
            SetGenLabels(FormID, False)
        End If
        ' A general label with a Uid other than "0" was made available by SetGenLabels, and its
        ' call (981 to 986) is keyed with the spoken text of entry CallID + 20.
        If CLabGen1.Uid <> "0" Then AddToKeyList(981, "U", CallArray(981).FullName, CallArray(1001).Spoken, CallArray(981).FullName)
        If CLabGen2.Uid <> "0" Then AddToKeyList(982, "FCPT", CallArray(982).FullName, CallArray(1002).Spoken, CallArray(982).FullName)
        If CLabGen3.Uid <> "0" Then AddToKeyList(983, "FCR", CallArray(983).FullName, CallArray(1003).Spoken, CallArray(983).FullName)
        If CLabGen4.Uid <> "0" Then AddToKeyList(984, "FCL", CallArray(984).FullName, CallArray(1004).Spoken, CallArray(984).FullName)
        If CLabGen5.Uid <> "0" Then AddToKeyList(985, "FCIN", CallArray(985).FullName, CallArray(1005).Spoken, CallArray(985).FullName)
        If CLabGen6.Uid <> "0" Then AddToKeyList(986, "FCOUT", CallArray(986).FullName, CallArray(1006).Spoken, CallArray(986).FullName)
        AddToKeyList(987, "ROLL", CallArray(987).FullName, CallArray(1007).Spoken, CallArray(987).FullName)
        AddToKeyList(991, "SWEEP", "SWEEP A QUARTER", CallArray(1011).Spoken, "SWEEP A QUARTER")
        ' HOME is offered only for HexMode below 2 without split, and PROMENADE HOME only on
        ' formations 11 and 12.
        If HexMode < 2 And Not SplitOn Then
            AddToKeyList(992, "HOME", "HOME", CallArray(1012).Spoken, "")
            If FormID = 11 Or FormID = 12 Then AddToKeyList(993, "PRH", "PROMENADE HOME", CallArray(1013).Spoken, "")
        End If
        Select Case HexMode
            Case 0, 1 : Sql = "SELECT * FROM HexMoves WHERE FormID = " & FormID & " ORDER BY CallID ASC;"
            Case Else : Sql = "SELECT * FROM Moves WHERE FormID = " & FormID & " ORDER BY CallID ASC;"
        End Select
        AdpMoves = New OleDbDataAdapter(Sql, Connection)
        AdpMoves.Fill(dsMoves, "Moves")
        GrdVar.Visibility = Windows.Visibility.Hidden
        ' Column 1 of each row holds the CallID and column 3 the action string that CheckActs
        ' scores.
        For i = 0 To dsMoves.Tables("Moves").Rows.Count - 1
            CallID = CInt(dsMoves.Tables("Moves").Rows(i).Item(1))
            CatID = CallArray(CallID).CGroup
            If CallFiltered(CallID, FormID, CatID) Then Continue For
            If CallArray(CallID).Program = -1 Then Continue For
            ' Packs call and formation into one number, e.g. call 123 on formation 45 gives
            ' 123045, which relies on FormID staying below 1000.
            CombID = CallID * 1000 + FormID
            CT = dsMoves.Tables("Moves").Rows(i).Item(3).ToString
            Result = CheckActs(CombID, CT, False, SplitOn)
            ' CP mode drops calls scoring -1 or 0.
            If CPMode Then If Result = -1 OrElse Result = 0 Then Continue For 'for CP calls, exclude any calls that may not be split in a 2x4
            SetCallLabels(CallID, FormID, Result, False)
        Next

        'add any to add as split calls after the last call is read

        If SPLFormID > 0 And Not SPLMode Then
            ' Each of the first two digits of the form data is rotated by 4 within 1 to 8, then
            ' the three-digit split formation is appended: "36" with SPLFormID 45 becomes
            ' "3672045"; SPL 1 builds SPLEnds from field 12, SPL 2 builds SplitCodeStart from
            ' field 11.
            Select Case SPL
                Case 1
                    SplitCodeStart = ""
                    CT = GetFormData(SPLFormID, 12)
                    SPLEnds = CT
                    Fm = CInt(Mid(CT, 1, 1)) + 4
                    If Fm > 8 Then Fm -= 8
                    SPLEnds &= Fm
                    Fm = CInt(Mid(CT, 2, 1)) + 4
                    If Fm > 8 Then Fm -= 8
                    SPLEnds &= Fm & Format(SPLFormID, "000")
                Case 2
                    SPLEnds = ""
                    CT = GetFormData(SPLFormID, 11)
                    SplitCodeStart = CT
                    Fm = CInt(Mid(CT, 1, 1)) + 4
                    If Fm > 8 Then Fm -= 8
                    SplitCodeStart &= Fm
                    Fm = CInt(Mid(CT, 2, 1)) + 4
                    If Fm > 8 Then Fm -= 8
                    SplitCodeStart &= Fm & Format(SPLFormID, "000")
            End Select
            ' Cleared so SetCallLabels applies its non-MyFlag colours and CombID to the split
            ' calls.
            MyFlag = False
            SPLList = SPLListCalls(SPLFormID, FormID, SPL)
            ' SPLList is read as fixed six-character records whose first three characters are the
            ' call ID; a trailing fragment shorter than six is ignored.
            For i = 1 To Len(SPLList) - 5 Step 6
                CT = Mid(SPLList, i, 6)
                CallID = CInt(Mid(CT, 1, 3))
                ' For calls 981 to 986 the third character picks the general label, e.g. 983 gives
                ' CLabGen3, tagged with the call ID plus the three-digit split formation.
                If CallID > 980 And CallID < 987 Then
                    GLab = GrdMain.FindName("CLabGen" & Mid(CT, 3, 1))
                    GLab.Background = GetColor(1)
                    GLab.Uid = "1"
                    GLab.Tag = CallID & Format(SPLFormID, "000")
                End If
                ' Split calls are always passed with result 1 and IsSplit set.
                SetCallLabels(CallID, SPLFormID, 1, True)
            Next
        End If
        KeyList.Sort()
        ' Layouts 0 and 1 are handed to FillCallList; layout 2 parses the padded records built in
        ' SetCallLabels: characters 1 to 20 are the full name, 21 to 35 the short name, and 36
        ' onward the CombID.
        Select Case LayoutMode
            Case 0, 1
                FillCallList()
            Case 2
                ExList.Sort()
                For i = 0 To ExList.Count - 1 'add to Extra calls list
                    LstExtra.Items.Add(New MainModule.ListItem(CInt(Mid(ExList(i), 36)), Trim(Mid(ExList(i), 1, 20)), Trim(Mid(ExList(i), 21, 15))))
                Next
                CustList.Sort()
                For i = 0 To CustList.Count - 1 'add to Customize calls list
                    LstCustom.Items.Add(New MainModule.ListItem(CInt(Mid(CustList(i), 36)), Trim(Mid(CustList(i), 1, 20)), Trim(Mid(CustList(i), 21, 15))))
                Next
        End Select
        Exit Sub
' Any runtime error resumes at the next statement, so a failed query or missing label leaves
' partly built lists.
ErrorHandler:
        Resume Next

    End Sub

    ''' <summary>
    ''' Result comes from CheckActs: 0 is a long line, 1 is plain availability, 99 means all, and
    ''' other values above 1 are alternate indexes for GetAltName; the result is encoded as a prefix
    ''' on CombID, e.g. 123045 becomes 3123045 for result 3, 1123045 for 99 and 97123045 for result
    ''' 1 with MyFlag set.
    ''' </summary>
    Private Sub SetCallLabels(ByVal CallID As Integer, ByVal FormID As Integer, ByVal Result As Integer, ByVal IsSplit As Boolean)

        'sets background color and tag of labels based on CallID, FormID and Result
        'adds calls to keylist, custom and extra lists as appropriate

        Dim MFormMvID As Integer
        Dim ZResult2 As Integer
        Dim CatID As Integer
        Dim AltFm As Integer
        Dim HasAlts As Boolean
        Dim NumAlts As Integer
        Dim AltID As Integer
        Dim MFormMove As String = ""
        Dim ZCheck As Boolean
        Dim CombID As Integer
        Dim CallName As String = ""
        Dim LabID As Integer
        Dim GLab As Label = Nothing

        CombID = CallID * 1000 + FormID
        CatID = CallArray(CallID).CGroup
        AltID = CallArray(CallID).Program
        ' A positive Program is the label ID of the call's family, and NumAlts 2 selects the 3x3
        ' handling below.
        If AltID > 0 Then NumAlts = 2 Else NumAlts = 1
        If YZMCheck.IsChecked = False Then ZCheck = True Else ZCheck = False 'if ZMode = 3 then all calls are at least possible in Plus but may not be in a Zcall

        ' With ZMode 3 and YZMCheck unchecked, the call must also have a move from MForm that
        ' scores the same result, or it is dropped entirely.
        If ZMode = 3 AndAlso ZCheck Then 'filter calls based on whether the action is possible from a secondary formation in a Plus-Type Zcall
            If Not MForm = ZForm Then 
                MFormMvID = CallID * 1000 + MForm
                MFormMove = GetMove(MFormMvID)
                If MFormMove = "" Then Exit Sub
                ZResult2 = CheckActs(MFormMvID, MFormMove, True, False)
                If Not ZResult2 = Result Then Exit Sub
            End If
        End If

        'determine the alternate formation.  AltFm = 1 then all calls are available

        AltFm = 0
        CallName = ""
        Select Case Result
            Case 99 
                CombID = 1000000 + CombID
                AltFm = 1
                CallName = "ALL"
            Case Is > 1
                CombID = Result * 1000000 + CombID
                AltFm = Result
                CallName = GetAltName(Result)
            Case 1
                If MyFlag Then CombID = 97000000 + CombID
        End Select

        ' The alternate name is prefixed, e.g. "ALL " followed by the full name.
        If Not CallName = "" Then CallName &= Space(1) & CallArray(CallID).FullName Else CallName = CallArray(CallID).FullName

        ' Call 575 is displayed on label CLab518.
        If CallID = 575 Then LabID = 518 Else LabID = CallID
        ' CP calls 950 to 959 are marked as having alternates so they reach the label code
        ' whatever their category, and 950 to 952 map onto other labels.
        If CPMode Then
            Select Case CallID
                Case 950 To 959
                    Select Case CallID
                        Case 950 : LabID = 97
                        Case 951 : LabID = 306
                        Case 952 : LabID = 43 : AltID = 343 
                    End Select
                    HasAlts = True
            End Select
        End If

        ' Only categories below 5, or the CP calls above, change grid labels.
        If CatID < 5 Or HasAlts Then 'three different ways to handle calls already on the list

            If LayoutMode = 2 Then 'call Lists mode

                Select Case NumAlts
                    Case 2 '3x3 mode
                        ' The family label's Uid grows by the eight-digit CombID plus a MyFlag
                        ' digit for each matching formation.
                        If Not Result = 0 Then 'family call
                            GLab = GrdMain.FindName("CLab" & AltID)
                            GLab.ToolTip = CallArray(AltID).FullName & Space(1) & "FAMILY"
                            GLab.Uid = GLab.Uid.ToString & Format(CombID, "00000000")
                            If MyFlag Then GLab.Uid = GLab.Uid.ToString & "0" Else GLab.Uid = GLab.Uid.ToString & "1"
                        End If
                    Case 1 'Call Lists mode
                        GLab = GrdMain.FindName("CLab" & LabID)
                        GLab.ToolTip = CallName
                End Select

                If Not IsNothing(GLab) Then 'set background color based on result
	            	Select Case NumAlts
	            		' In 3x3 mode a white label is never overwritten by an alternate result,
	            		' and MistyRose is not replaced by Plum.
	            		Case 2 '3x3 mode
	            			Select Case Result
                                Case 0 
                                    If GLab.Background Is Brushes.Transparent Then
                                        GLab.Tag = CStr(0)
                                        GLab.Background = Brushes.LightSteelBlue
                                    End If
	            				Case 1
                                    If MyFlag Then
                                        GLab.Background = Brushes.Plum
                                    Else
                                        GLab.Background = Brushes.White
                                    End If
                                    GLab.Tag = CStr(AltID * 1000 + FormID)
                                Case Else
                                    If Not GLab.Background Is Brushes.White Then
                                        If MyFlag Then
                                            If Not GLab.Background Is Brushes.MistyRose Then GLab.Background = Brushes.Plum
                                        Else
                                            GLab.Background = Brushes.MistyRose
                                        End If
                                        GLab.Tag = CStr(AltID * 1000 + FormID)
                                    End If
	            			End Select
                        ' In list mode the tag is 0 for long lines and the CombID otherwise, and
                        ' colour follows result, MyFlag and IsSplit.
                        Case 1 'call lists mode
                            Select Case Result
                                Case 0
                                    GLab.Background = Brushes.LightSteelBlue
                                    GLab.Tag = CStr(0)
	            				Case 1
                                    If MyFlag Then
                                        GLab.Background = Brushes.Plum
                                    Else
                                        If IsSplit Then
                                            GLab.Background = GetColor(6)
                                        Else
                                            GLab.Background = Brushes.White
                                        End If
                                    End If
                                    GLab.Tag = CStr(CombID)
	            				Case Else
                                    If MyFlag Then
                                        GLab.Background = Brushes.Plum
                                    Else
		            		            GLab.Background = Brushes.MistyRose 
                                    End If
                                    GLab.Tag = CStr(CombID)
	            			End Select
	            	End Select					
                End If

            Else 'Call Grid mode or Wheel/Squircle mode (LayoutMode = 0, 1)

                ' In grid and wheel layouts only these five calls get labels, and only when
                ' ActCode ends in "300" under CP mode or "000" otherwise.
                Select Case CallID
                    Case 5, 168, 171, 190, 427
                        If (CPMode AndAlso Right(ActCode, 3) = "300") OrElse (Not CPMode AndAlso Right(ActCode, 3) = "000") Then
                            GLab = GrdMain.FindName("CLab" & CallID)
                            GLab.Tag = CStr(CombID)
                            GLab.Background = Brushes.White
                        End If
                End Select

            End If

        End If

        If Result = 0 Then Exit Sub 'don't add a call to any list if it's located in a long line
        AddToKeyList(CombID, CallArray(CallID).ShortName, CallArray(CallID).FullName, CallArray(CallID).Spoken, CallName)

        If LayoutMode = 2 Then ' add call to extra or customize list (LayoutMode = 2)
            Select Case CatID
                ' PadRight does not truncate, so the fixed-column parse in ListCalls relies on
                ' names fitting 20 and 15 characters.
                Case 7 : ExList.Add(CallArray(CallID).FullName.PadRight(20) & CallArray(CallID).ShortName.PadRight(15) & CombID & "")
                Case 8 : CustList.Add(CallArray(CallID).FullName.PadRight(20) & CallArray(CallID).ShortName.PadRight(15) & CombID & "")
            End Select
        End If

    End Sub

    ''' <summary>
    ''' All six general labels are first reset: colour and Uid 0 when SPLCheck or SPLMode is set,
    ''' else 6. Because ListCalls keys any label whose Uid is not "0", all six are keyed outside
    ''' split. In square mode, moves 981 to 986 are then scanned to light matching labels.
    ''' </summary>
    Private Sub SetGenLabels(ByVal FormID As Integer, ByVal SPLCheck As Boolean)

        Dim CallID As Integer
        Dim i, j, k As Integer
        Dim AdpMoves As OleDbDataAdapter
        Dim dsMoves As New DataSet
        Dim GLab As Label = Nothing
        Dim CT As String
        Dim Sql As String = ""

        On Error Resume Next

        If SPLCheck Or SPLMode Then
            k = 0
        Else
            k = 6
        End If
        For i = 1 To 6
            GLab = GrdMain.FindName("CLabGen" & i)
            GLab.Background = GetColor(k)
            ' The integer k becomes the string "0" or "6" here.
            GLab.Uid = k
            GLab.Tag = CStr(i)
        Next
        ' Hex modes keep the reset state.
        If HexMode > -1 Then Exit Sub
        Sql = "SELECT * FROM Moves WHERE FormID = " & FormID & " AND CallID > 980 AND CallID < 987 ORDER BY CallID ASC;"
        AdpMoves = New OleDbDataAdapter(Sql, Connection)
        AdpMoves.Fill(dsMoves, "Moves")
        For i = 0 To dsMoves.Tables("Moves").Rows.Count - 1
            CT = dsMoves.Tables("Moves").Rows(i).Item(3).ToString
            For j = 1 To Len(CT)
                ' The first "X" whose characters two to four places later match the last three
                ' characters of ActCode decides the row; the three digits after that must be below
                ' 999 unless SplitOn is set.
                If Mid(CT, j, 1) = "X" Then
                    If Mid(CT, j + 2, 3) = Right(ActCode, 3) Then
                        If SplitOn Or CInt(Mid(CT, j + 5, 3)) < 999 Then
                            CallID = CInt(dsMoves.Tables("Moves").Rows(i).Item(1))
                            ' Call 981 maps to CLabGen1 through 986 to CLabGen6.
                            GLab = GrdMain.FindName("CLabGen" & CallID - 980)
                            GLab.Background = GetColor(1)
                            GLab.Uid = "1"
                            If SPLMode Then GLab.Tag = CallID & Format(FormID, "000")
                        End If
                        Exit For
                    End If
                End If
            Next
        Next

    End Sub


#End Region

End Class
