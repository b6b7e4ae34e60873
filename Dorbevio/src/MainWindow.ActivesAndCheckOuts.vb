' Works out, for the formation whose FormID is given, which tags are active and which checkout and
' home labels on the window light up. Both routines read one row by FormID through the shared
' Connection into a fresh DataSet, then write form-level state that the rest of MainWindow reads:
' GetActives fills ActTag, ActCol, HdSwap, AltHdTag, AltSdTag and NameLab, and CheckOuts colours
' and tags the checkout and home labels. CheckOuts reads the current box and position state
' (SelArr, BPlace, GPlace, RotB, RotG, Flipped, HexMode) but does not call GetActives. GetRotName
' and GetRotNum convert between digits 1-8 and four-character codes.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Data.OleDb

Partial Public Class MainWindow
    Inherits System.Windows.Window

    '******************************************************************************************
    '*  This class has been split into smaller parts for descriptive purposes.  Each of the   *
    '*  parts contain the variables, properties and methods associated with the particular    *
    '*  functional area designated in the partial class header.                               *
    '****************************************************************************************** 

#Region "Declarations"

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Builds the active tag list for FormID from columns 9 to 20 of its Formations row, then
    ''' decides from the VTag codes whether the first two tags swap (HdSwap), which colour state
    ''' each slot gets (ActCol) and which later slot can stand in for an unused first or second one
    ''' (AltHdTag, AltSdTag).
    ''' </summary>
    Private Sub GetActives(ByVal FormID As Integer)
        Dim Num As String = ""
        Dim TNum As String = ""
        Dim x As Integer
        Dim SNum As Integer
        Dim ANum() As Integer
        Dim A1 As Integer
        Dim A2 As Integer
        Dim SetTo As Boolean
        Dim Adp As OleDbDataAdapter
        Dim DTS As DataSet
        Dim F As Integer
        Dim Sql As String

        ' ANum(x) ends as 0, 1 or 2 for ActTag(x), and only indexes 1 to 8 are ever read.
        ReDim ANum(10)

        DTS = New DataSet

        ' Any error, such as there being no row for FormID, jumps to ErrHandler. That handler
        ' resumes at the next statement, so the method still runs to the end with whatever values
        ' were already set.
        On Error GoTo ErrHandler
        'get all information for this formation in the Formations table
        Sql = "SELECT * FROM Formations WHERE FormID = ?;"
        'get the information and set it up in the DataSet with the "Forms" table
        Adp = New OleDbDataAdapter(Sql, Connection)
        Adp.SelectCommand.Parameters.AddWithValue("FormID", FormID)
        Adp.Fill(DTS, "Forms")
        'and the active tags at this time
        ActTag(0) = "1234"
        For x = 1 To 12
            ActTag(x) = ""
        Next

        'clear any swap that may be currently in effect
        HdSwap = 0

        'save over so we do not lose the original colors
        If ActCol(1) = 2 Then
            ' SNum remembers which of slots 1 and 2 held colour 2 before ActCol(1) and ActCol(2)
            ' are cleared further down, so that colour can be put back. If both held it, slot 2
            ' wins.
            SNum = 1
        End If

        If ActCol(2) = 2 Then
            SNum = 2
        End If

        'get the GSwap for Box Scripters
        If FormID = 2 Then
            ' Picks the VTag pair to test from Flipped, with 0 treated as 4: Flipped 0 gives F = 9
            ' - 4*2 = 1, 1 gives 7, 2 gives 5 and 3 gives 3.
            F = Flipped
            If F = 0 Then
                F = 4
            End If
            F = 9 - F * 2

            If Int(VTag((F)) / 100) = 11 Or Int(VTag(F) / 100) = 13 Then
                If Int(VTag(F + 1) / 100) = 22 Or Int(VTag(F + 1) / 100) = 24 Then
                    GSwap = 1
                Else
                    GSwap = 0
                End If
            End If

            ' This test runs after the first one and overrides it. If neither VTag(F) nor
            ' VTag(F+1) has hundreds 11 or 13, GSwap keeps the value it had before the call.
            If Int(VTag(F + 1) / 100) = 11 Or Int(VTag(F + 1) / 100) = 13 Then
                If Int(VTag(F) / 100) = 22 Or Int(VTag(F) / 100) = 24 Then
                    GSwap = 1
                Else
                    GSwap = 0
                End If
            End If
        End If

        'clear it
        ActCol(0) = 2

        ' Columns 9 to 18 go into ActTag(1) to ActTag(10). A DBNull value gives an empty ToString,
        ' so A1 stays 0 and that slot's colour is cleared to 0.
        For x = 9 To 18
            A1 = 0
            If IsNothing(DTS.Tables("Forms").Rows(0)(x)) = False Then
                If (DTS.Tables("Forms").Rows(0)(x)).ToString <> "" Then
                    A1 = DTS.Tables("Forms").Rows(0)(x)
                End If
            End If
            If A1 <> 0 Then
                ActTag(x - 8) = A1
                If x = 9 Then
                    SetTo = True
                    Num = ActTag(1)
                End If
                If x = 10 Then
                    SetTo = True
                    TNum = ActTag(2)
                End If
                ' A slot already at colour 2 keeps it and sets ActCol(0) to 1; any other filled
                ' slot becomes 1.
                If ActCol(x - 8) = 2 Then
                    ActCol(0) = 1
                Else
                    ActCol(x - 8) = 1
                End If
            Else
                ActCol(x - 8) = 0
            End If
        Next

        'Ignore condensed programming modifications, used in AutoMode
        'this name must be setup in GetActives for it to return to LeadDis and FillNames
        If CPMode = False Then
            ' In ActShort, 5 and 6 must hold the same names shown on the two labels, because other
            ' routines read them back from there.
            Select Case FormID
                Case 22, 23, 30, 31
                    ActiveLabelOne.Content = "TRLS"
                    ActShort(5) = "TRLS"
                    ActiveLabelOne.ToolTip = "TRAILERS ACTIVE"
                    ActiveLabelTwo.Content = "LDS"
                    ActShort(6) = "LDS"
                    ActiveLabelTwo.ToolTip = "LEADERS ACTIVE"

                Case Else
                    ActiveLabelOne.Content = "VCT"
                    ActShort(5) = "VCT"
                    ActiveLabelOne.ToolTip = "VERY CENTERS ACTIVE"
                    ActiveLabelTwo.Content = "VEND"
                    ActShort(6) = "VEND"
                    ActiveLabelTwo.ToolTip = "VERY ENDS ACTIVE"
            End Select

            'copy the data if necessary
            If HexMode > -1 Then
                ' The hex labels only mirror the standard ones while HexMode is 0 or above.
                HexCLab5.Content = ActiveLabelOne.Content.ToString
                HexCLab5.ToolTip = ActiveLabelOne.ToolTip

                HexCLab6.Content = ActiveLabelTwo.Content.ToString
                HexCLab6.ToolTip = ActiveLabelTwo.ToolTip
            End If

        End If
        'set all to unactive
        If SetTo Then
            ' Int(VTag/100) gives the first two digits and Int(VTag/1000) the first one. For
            ' example, VTag(1)=1113 and VTag(2)=2123 give 11 and 21, and 1 + 2 = 3 is not 2, so
            ' the first tag is marked 1 and the second 2. A decision here skips the per-tag scan
            ' entirely.
            If (Int(VTag(1) / 100) = 11 Or Int(VTag(2) / 100) = 11 Or Int(VTag(1) / 100) = 13 Or Int(VTag(2) / 100) = 13) Then
                If Int(VTag(1) / 1000) + Int(VTag(2) / 1000) <> 2 Then
                    ANum(1) = 1
                    ANum(2) = 2
                    GoTo EndAct
                End If
            End If

            ' This is the mirror case for VTag(3) and VTag(4), and it marks the first two tags the
            ' other way round, which later swaps ActTag(1) and ActTag(2).
            If (Int(VTag(3) / 100) = 11 Or Int(VTag(4) / 100) = 11 Or Int(VTag(3) / 100) = 13 Or Int(VTag(4) / 100) = 13) Then
                If Int(VTag(3) / 1000) + Int(VTag(4) / 1000) <> 2 Then
                    ANum(2) = 1
                    ANum(1) = 2
                    GoTo EndAct
                End If
            End If

        End If

        For x = 1 To 8
            ' A two-digit tag names two VTag entries. For example, tag "12" with VTag(1)=1113 and
            ' VTag(2)=2123 gives 11*100 + 21 = 1121, so ANum(x)=1 when GSwap is 0. Each group of
            ' cases only applies under the GSwap value it tests.
            If Len(ActTag(x)) = 2 Then 'split it up
                A1 = Mid(ActTag(x), 1, 1)
                A2 = Mid(ActTag(x), 2, 1)
                Select Case Int(VTag(A1) / 100) * 100 + Int(VTag(A2) / 100)
                    Case 1121, 1123, 1321, 1323, 2111, 2311, 2113, 2313
                        If GSwap = 0 Then
                            ANum(x) = 1
                        End If
                    Case 1122, 1124, 1322, 1324, 2211, 2411, 2213, 2413
                        If GSwap = 1 Then
                            ANum(x) = 1
                        End If
                    Case 1222, 1224, 1422, 1424, 2212, 2412, 2214, 2414
                        If GSwap = 0 Then
                            ANum(x) = 2
                        End If
                    Case 1221, 1223, 1421, 1423, 2112, 2312, 2114, 2314
                        If GSwap = 1 Then
                            ANum(x) = 2
                        End If
                End Select
            End If
        Next
EndAct:

        ' Tag 1 keeps column 9 unless it is marked 2, in which case it takes column 10 and HdSwap
        ' is set; tag 2 works the other way round. A mark of 1 on tag 1 or 2 on tag 2 leaves the
        ' tag as it was loaded.
        If SetTo Then
            Select Case ANum(1)
                Case 0
                    ActTag(1) = Num
                Case 2
                    ActTag(1) = TNum
                    HdSwap = 1
            End Select

            Select Case ANum(2)
                Case 0
                    ActTag(2) = TNum
                Case 1
                    ActTag(2) = Num
                    HdSwap = 1
            End Select
        End If
        '*******************
        ActCol(1) = 0
        ActCol(2) = 0

        '*******************

        For x = 1 To 8
            ' Slots 1 and 2 light only if some tag from 1 to 8 got a mark, and each one gets back
            ' colour 2 when SNum shows it had that colour before.
            If ANum(x) > 0 Then
                If SNum = 1 Then
                    ActCol(1) = 2
                Else
                    ActCol(1) = 1
                End If
                If SNum = 2 Then
                    ActCol(2) = 2
                Else
                    ActCol(2) = 1
                End If
                Exit For
            End If
        Next

        ' ActCol(0) ends as 1 if any slot from 1 to 12 holds colour 2, otherwise as 2.
        ActCol(0) = 2
        For x = 1 To 12
            If ActCol(x) = 2 Then
                ActCol(0) = 1
                Exit For
            End If
        Next

        'DO NOT ALLOW IF HMARK IS SET UP ALL BOXES IN MOTION
        If FormID = 2 And SelArr > 4 Then
            ' Taking this jump skips the resets below, so AltHdTag and AltSdTag keep their values
            ' from the previous call.
            GoTo EndIt
        End If

        AltHdTag = 0
        ' When tag 1 is unmarked, AltHdTag points to the first tag from 3 to 8 marked 1; if there
        ' is none, it stays 0.
        If ANum(1) = 0 Then
            For x = 3 To 8
                If ANum(x) = 1 Then
                    AltHdTag = x
                    Exit For
                End If
            Next
        End If


        '*************************************
        AltSdTag = 0
        ' In the same way, AltSdTag points to the first tag from 3 to 8 marked 2 when tag 2 is
        ' unmarked.
        If ANum(2) = 0 Then
            For x = 3 To 8
                If ANum(x) = 2 Then
                    AltSdTag = x
                    Exit For
                End If
            Next
        End If


EndIt:
        '*************************************

        'handle wedge movers
        For x = 11 To 12
            If ActCol(x) = 2 Then
                ActCol(0) = 1
                Exit For
            End If
        Next

        ' Columns 19 and 20 fill NameLab(5) and NameLab(6), and an empty value leaves 0.
        NameLab(5) = 0
        'save the VCENTERS & VENDS
        If IsNothing(DTS.Tables("Forms").Rows(0)(19)) = False Then
            If (DTS.Tables("Forms").Rows(0)(19)).ToString <> "" Then
                NameLab(5) = DTS.Tables("Forms").Rows(0)(19)
            End If
        End If

        NameLab(6) = 0
        'save the BOUNDPLACE
        If IsNothing(DTS.Tables("Forms").Rows(0)(20)) = False Then
            If (DTS.Tables("Forms").Rows(0)(20)).ToString <> "" Then
                NameLab(6) = DTS.Tables("Forms").Rows(0)(20)
            End If
        End If

        ' Builds digit lists from NameLab(1) to NameLab(4), which come in unchanged from outside
        ' this method. For example, NameLab = 1, 2, 1, 0 gives ActTag(11)="13" and ActTag(12)="2",
        ' both cleared at the start of the call.
        For x = 1 To 4
            Select Case NameLab(x)
                Case 1
                    ActTag(11) = ActTag(11) & x
                Case 2
                    ActTag(12) = ActTag(12) & x
            End Select

        Next

        Exit Sub
        'it went to the end - could not find that formation?
ErrHandler:
        Resume Next
    End Sub

    ''' <summary>
    ''' Colours the three checkout labels and the home label for FormID against the selected box
    ''' SelArr. It also stores in CLabGen12.Tag, and for FormID 11 in CLabGen13.Tag, a home code
    ''' built from the board place, Flipped and FormID.
    ''' </summary>
    Private Sub CheckOuts(ByVal FormID As Integer)
        Dim L As System.Windows.Controls.Label
        Dim x As Integer
        Dim Num As Integer
        Dim CLen As Integer
        Dim NoGood As Boolean
        Dim Adp As OleDbDataAdapter
        Dim DTS As DataSet
        Dim F As Integer
        Dim Col As Integer
        Dim CCol, Sql As String
        Dim Place As Integer
        Dim WTag As Integer

        ' Every failing statement is skipped, so a missing row or a non-numeric label Tag leaves
        ' labels in their reset state rather than raising an error.
        On Error Resume Next
        'quit if we are stopping on a commandlist or starting one
        If MStop = 0 And MRun = True Then Exit Sub

        ' The labels are reset before any early exit, so each exit path leaves them neutral.
        CLabGen12.Background = Brushes.LightSteelBlue
        CLabGen12.Tag = ""
        CLabGen13.Background = Brushes.LightSteelBlue
        ControlLabel168.Uid = "0"
        ControlLabel171.Uid = "0"
        ControlLabel5.Uid = "0"

        'check to see if we pressed a shortcut or caller hit - which will make a command list
        'Ignore shortcut checkouts
        If SPLMode = True Then GoTo EndOuts

        'Ignore condensed programming modifications, used in AutoMode
        If CPMode = True Then
            Select Case FormID
                Case 2, 280, 48, 22, 32, 58, 8, 168
                    CPCheckOuts(FormID)
            End Select
            GoTo EndOuts
        End If

        If FormID = 0 Or ZMode > 0 Then Exit Sub
        L = ControlLabel168
        '*************************************************************

        DTS = New DataSet

        'setup the SQL string
        Sql = ""
        ' F is the column just before the three checkout strings. Those strings sit at F+1 to F+3,
        ' and the home string sits at F+4.
        Select Case HexMode
            Case -1
                Sql = "SELECT * FROM Formations WHERE FormID = ?;"
                F = 24
            Case 0, 1
                Sql = "SELECT * FROM HexForms WHERE FormID = ?;"
                F = 27
            Case Else
                Exit Sub
        End Select

        'get the information and set it up in the DataSet with the "Forms" table
        Adp = New OleDbDataAdapter(Sql, Connection)
        Adp.SelectCommand.Parameters.AddWithValue("FormID", FormID)
        Adp.Fill(DTS, "Forms")
        CCol = ""
        ' Checkout strings 1, 2 and 3 drive ControlLabel168, ControlLabel5 and ControlLabel171.
        For Col = 1 To 3
            CCol = ""
            CCol = DTS.Tables("Forms").Rows(0)(F + Col).ToString
            'get length of string, if more than six, skip orientations
            CLen = Len(CCol)
            ' A string longer than six characters holds offsets: only its first four digits are
            ' scanned, and the character five places after a digit gives that digit's place
            ' offset.
            If CLen > 6 Then
                CLen = 4
                NoGood = True
            Else
                CLen = Len(CCol)
                NoGood = False
            End If
            If CCol <> "" Then
                Select Case Col
                    Case 1
                        L = ControlLabel168
                    Case 2
                        L = ControlLabel5
                    Case 3
                        L = ControlLabel171
                End Select
                ' Only labels whose Tag parses to a positive number are coloured, and they start
                ' as colour 1.
                If L.Tag.ToString <> "" Then
                    If CInt(L.Tag.ToString) > 0 Then
                        L.Background = GetColor(1)

                        '*************************************************************
                        '*************************************************************
                        '*************************************************************
                        For x = 1 To CLen
                            Num = Val(Mid(CCol, x, 1))
                            If Num = SelArr Then

                                ' The place-based colouring applies only when characters 2 to 4 of
                                ' ActCode are "000" or AutoMode is on; in that case the scan stops
                                ' at the first match.
                                If Mid(ActCode, 2, 3) = "000" Or AutoMode > 0 Then
                                    'determine new Place, position, we are accessing by board Place, not calling Place
                                    If NoGood Then
                                        ' Example: BPlace 3 plus offset 2 gives 5, which wraps to
                                        ' 1.
                                        Place = BPlace + CInt(Mid(CCol, x + 5, 1))
                                        If Place > 4 Then Place = Place - 4
                                    Else
                                        Place = GPlace
                                    End If
                                    ' Without offsets Place equals GPlace, so only RotB and RotG
                                    ' decide between colours 5, 6 and 4. Colour 5 also sets the
                                    ' label's Uid to "1".
                                    If RotB = 1 Then
                                        If RotG = 1 And GPlace = Place Then
                                            L.Background = GetColor(5)

                                            L.Uid = "1"


                                        Else
                                            L.Background = GetColor(6)
                                        End If
                                    Else
                                        L.Background = GetColor(4)
                                    End If
                                    'found it, no need to go further
                                    Exit For
                                End If

                                ' Otherwise a matching digit gives colour 2 when ChkSmart is
                                ' ticked, or the neutral colour when it is not, and scanning goes
                                ' on.
                                If ChkSmart.IsChecked Then
                                    L.Background = GetColor(2)
                                Else

                                    L.Background = Brushes.LightSteelBlue


                                End If

                            End If
                        Next
                        '*************************************************************
                        '*************************************************************
                        '*************************************************************
                    End If
                End If
            End If
        Next

        CCol = ""
        CCol = DTS.Tables("Forms").Rows(0)(F + 4).ToString


        'light the home formation, if it covers all boxes then just track the selList
        If CCol <> "" Then
            ' Every digit writes the colour again, so the result comes from the last digit that
            ' writes. A digit that matches while RotB is not 1 writes nothing.
            For Num = 1 To Len(CCol)
                x = Val(Mid(CCol, Num, 1))
                If x = ArrC(SelArr) Then
                    If RotB = 1 Then
                        If RotG = 1 Then
                            CLabGen12.Background = GetColor(5)
                        Else
                            CLabGen12.Background = GetColor(6)
                        End If
                    End If
                Else
                    CLabGen12.Background = GetColor(4)
                End If
            Next
        Else
            ' An empty home string leaves CLabGen12 with an empty Tag and its old ToolTip.
            Exit Sub
        End If

        ' WTag = 900000 + place*1000 + FormID, where place is BPlace turned by Flipped. Example:
        ' Flipped 0, BPlace 2, FormID 11 gives 902011. A Flipped value outside 0 to 3 leaves WTag
        ' at 0.
        Select Case Flipped
            Case 0
                WTag = 900000 + BPlace * 1000 + FormID

            Case 1
                ' On the standard board, places 1 to 4 wrap: Flipped 1 adds 1 (4 becomes 1),
                ' Flipped 2 adds 2 (3 becomes 1) and Flipped 3 subtracts 1 (1 becomes 4).
                If HexMode = -1 Then
                    Select Case BPlace
                        Case Is < 4
                            WTag = 900000 + (BPlace + 1) * 1000 + FormID
                        Case Else
                            WTag = 900000 + (BPlace - 3) * 1000 + FormID
                    End Select
                Else
                    ' In hex mode, places shift by fixed amounts that depend on Flipped, and no
                    ' wrap is applied.
                    WTag = 900000 + (BPlace + 6) * 1000 + FormID

                End If
            Case 2
                If HexMode = -1 Then
                    Select Case BPlace
                        Case Is < 3
                            WTag = 900000 + (BPlace + 2) * 1000 + FormID
                        Case Else
                            WTag = 900000 + (BPlace - 2) * 1000 + FormID

                    End Select
                Else
                    Select Case BPlace
                        Case Is < 4
                            WTag = 900000 + (BPlace + 3) * 1000 + FormID
                        Case Else
                            WTag = 900000 + (BPlace - 3) * 1000 + FormID
                    End Select
                End If
            Case 3
                If HexMode = -1 Then
                    Select Case BPlace
                        Case 1
                            WTag = 900000 + (BPlace + 3) * 1000 + FormID
                        Case Else
                            WTag = 900000 + (BPlace - 1) * 1000 + FormID
                    End Select
                Else
                    Select Case BPlace
                        Case Is < 4
                            WTag = 900000 + (BPlace + 9) * 1000 + FormID
                        Case Else
                            WTag = 900000 + (BPlace + 3) * 1000 + FormID
                    End Select
                End If
        End Select
        CLabGen12.Tag = CStr(WTag)
        ' Place 1, CrtGroup 1 or having no group selected all give the plain "HOME" tip; otherwise
        ' the selected group's name is put in front.
        If Int(WTag / 1000) = 901 Or CrtGroup = 1 Or ComFGroups.SelectedIndex = -1 Then
            CLabGen12.ToolTip = "HOME"
        Else
            CLabGen12.ToolTip = ComFGroups.SelectedItem.ToString & " HOME"
        End If


        'VERY 3/4 TAG


        If HexMode = -1 And FormID = 11 Then
            ' For FormID 11 on the standard board, the second home label copies the first one's
            ' colour, and codes 901011 and 904011 are replaced by 914011 and 915011.
            CLabGen13.Background = CLabGen12.Background

            Select Case WTag
                Case 901011
                    CLabGen13.Tag = "914011"

                Case 904011
                    CLabGen13.Tag = "915011"

                Case Else
                    CLabGen13.Tag = CStr(WTag)
            End Select

        End If
        ' This tip is set whenever the home string is not empty, whatever the FormID.
        CLabGen13.ToolTip = "PROMENADE HOME"
EndOuts:
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Returns the four-character code for digits "1" to "8"; any other input leaves the result as
    ''' Nothing.
    ''' </summary>
    Private Function GetRotName(ByVal Num As String) As String
        'change a number to it's four character equiv

        On Error Resume Next

        Select Case Num
            Case Is = "1"
                GetRotName = "1113"
            Case Is = "2"
                GetRotName = "2123"
            Case Is = "3"
                GetRotName = "1214"
            Case Is = "4"
                GetRotName = "2224"
            Case Is = "5"
                GetRotName = "1311"
            Case Is = "6"
                GetRotName = "2321"
            Case Is = "7"
                GetRotName = "1412"
            Case Is = "8"
                GetRotName = "2422"
        End Select
        On Error GoTo 0
    End Function

    ''' <summary>
    ''' Reverses GetRotName when given the first two characters of its result. For example,
    ''' GetRotName("3") is "1214", and "12" maps back to "3". Any other input leaves the result as
    ''' Nothing.
    ''' </summary>
    Private Function GetRotNum(ByVal Num As String) As String
        'change it from the four character version to a number 1-8

        On Error Resume Next

        Select Case Num
            Case Is = "11"
                GetRotNum = "1"
            Case Is = "21"
                GetRotNum = "2"
            Case Is = "12"
                GetRotNum = "3"
            Case Is = "22"
                GetRotNum = "4"
            Case Is = "13"
                GetRotNum = "5"
            Case Is = "23"
                GetRotNum = "6"
            Case Is = "14"
                GetRotNum = "7"
            Case Is = "24"
                GetRotNum = "8"
        End Select
        On Error GoTo 0
    End Function

#End Region

End Class
