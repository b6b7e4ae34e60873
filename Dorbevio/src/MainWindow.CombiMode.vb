' Drives the main window's combination-mode panel and turns stored module code strings into
' readable routine lines. HexListMod reads a fixed-width code string from either LstModPreview.Tag
' or the HexModules table. It splits the string into 61-character records and fills ModList and
' LstModPreview with formatted labels. CMOnOFF opens and closes the panel; CMListForms fills the
' group and formation combos, which drive WShowFormation, while the two CombiLabels choose whether
' CMLimit1 or CMLimit2 receives the band pattern CMGetActives computes. ModList is shared:
' HexListMod rebuilds it for previews, while CmBtOK_Click overwrites it with a snapshot of
' LstRoutine that CMUndo copies back, guarded by the index pair kept in BtCMClose.Tag. Every
' method uses On Error Resume Next, so a failed conversion or query skips that statement and
' leaves its variables at their previous values.
Option Explicit On
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Input
Imports SharpGL
Imports SharpGL.SceneGraph
Imports SharpGL.Enumerations
Imports SharpGL.SceneGraph.Lighting
Imports System.Windows.Threading
Imports System.Speech
Imports System.Windows.Resources
Imports Dorbevio.MainModule
Imports Microsoft.Win32


Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region " Comnbi Modes "

    Private Sub HexListMod(ModID As Integer)
        Dim MCnt2, BlockType As Integer
        Dim BlockCode As Integer
        Dim NewLine2 As String
        Dim NewMode As Integer
        Dim NewFA, NewID As String
        Dim BlockCall As Integer
        Dim NewCaller As String
        Dim NewFormID2, NewFormID As Integer
        Dim NewActNme As String
        Dim NewArrow As Integer
        Dim NewTmpName As String
        Dim MCnt As Integer
        Dim Modul As String = ""
        Dim DocComment, DocLine, NewShort As String
        Dim NewComment As String = ""
        NewActNme = ""
        NewCaller = ""
        NewShort = ""
        NewTmpName = ""
        NewLine2 = ""
        Dim ModQuery, NewBits As String
        Dim CharBlock As String = ""
        NewFA = ""
        NewID = ""
        NewBits = ""
        DocLine = ""
        ModQuery = ""
        Dim ModSet As DataSet = New DataSet

        ' Because errors are resumed, a CInt over non-digits or a query that returns no row just
        ' skips the statement; Modul then stays "" and later fields keep their earlier values.
        On Error Resume Next
        IsLoad = True
        ' Clearing Items does not touch LstModPreview.Tag, so the ModID = 0 path can still read
        ' the string stored there.
        ModList.Clear()
        LstModPreview.Items.Clear()
        IsLoad = False
        If ModID = 0 Then
            Modul = LstModPreview.Tag.ToString
        Else
            ModQuery = "SELECT Name, Code, Text FROM HexModules WHERE ModID = " & ModID & ";"
            Dim da As OleDbDataAdapter = New OleDbDataAdapter(ModQuery, Connection)
            da.Fill(ModSet, "Mods")
            ' Column 1 of the query, Code, holds the record string.
            Modul = ModSet.Tables("Mods").Rows(0).Item(1).ToString
        End If
        ' Header fields are the form ID at characters 6-8 and the arrangement digit at 30; the
        ' first entry joins the two 20-character name halves that GetFormName returns.
        NewFormID = CInt(Mid(Modul, 6, 3))
        NewShort = GetFormName(NewFormID, True)
        NewComment = (Trim(Mid(NewShort, 1, 20))) & Space(1) & Trim(Mid(NewShort, 21, 20))
        ModList.Add(New ListItem(0, "", NewComment))

        NewMode = CInt(Mid(Modul, 30, 1))
        NewComment = Space(3) & HexGetFasrName(NewMode, "HexRLab") & "  ARR."
        DocComment = Mid(Modul, 2, 60)
        ModList.Add(New ListItem(0, DocComment, NewComment))

        Dim LabCnt, LabCnt2 As Integer
        ' Records are 61 characters wide and start at MCnt + 1, so the first record shares the
        ' header span. The bound stops one record early, and the closing lines handle that last
        ' record through MCnt2; e.g. with Len = 305, MCnt takes 1, 62, 123 and 184, and MCnt2 ends
        ' at 245.
        For MCnt = 1 To Len(Modul) - 121 Step 61
            ' A "Z" as the record's fourth character marks a flag record.
            If Mid(Modul, MCnt + 4, 1) = "Z" Then
                CharBlock = Mid(Modul, MCnt + 1, 61)
                NewArrow = CInt(Mid(CharBlock, 5, 1))
                BlockCall = CInt(Mid(CharBlock, 1, 3))
                Select Case NewArrow
                    Case 4
                        NewFormID = CInt(Mid(CharBlock, 11, 3))
                    Case 5
                        NewFormID = CInt(Mid(CharBlock, 32, 3))
                End Select

                ' Codes 991-997 index CallArray ten lower, e.g. 993 reads CallArray(983); other
                ' codes above 900 (901-990, 998 up) show as HOME; lower codes index CallArray
                ' directly.
                Select Case BlockCall
                    Case 991 To 997
                        NewCaller = CallArray(BlockCall - 10).FullName
                        If BlockCall = 991 Then
                            NewID = "04"
                        Else
                            NewID = "02"
                        End If
                    Case Is > 900
                        NewCaller = "HOME"
                    Case Else
                        NewCaller = CallArray(BlockCall).FullName
                End Select

                NewShort = (HexGetFasrName(NewArrow, "HexSLab") & " ")

                ' The four characters at record positions 7-10 become a bit string; NewFA spreads
                ' its first twelve bits over 16 positions, with zeros at positions 2, 3, 7 and 15,
                ' so position NewMode + 1 lines up with label index NewMode.
                NewBits = HexGetBinary(Mid(CharBlock, 7, 4))
                NewFA = Mid(NewBits, 1, 1) & "00" & Mid(NewBits, 2, 3) & "0" & Mid(NewBits, 5, 7) & "0" & Mid(NewBits, 12, 1)

                ' Scans label indexes 3 to 15; index 3 is tested only when the arrow is 4, and
                ' each "1" appends that index's HexZLab label.
                NewMode = 3
                Do
                    If NewArrow = 4 Or NewMode <> 3 Then
                        If Mid(NewFA, NewMode + 1, 1) = "1" Then
                            NewShort = NewShort & (HexGetFasrName(NewMode, "HexZLab") & " ")
                        End If
                    End If
                    NewMode += 1
                Loop Until NewMode > 15
                NewComment = NewShort & NewCaller
            Else
                ' A record starting "000" or marked "W" yields a destination line taken from the
                ' next record. If that record is also "W", the line is "MN" plus the 15 characters
                ' at its position 44. Otherwise it is "[TO]" plus the form whose ID sits at its
                ' positions 5-7. A blank remainder jumps to Cont1, which skips the entries and the
                ' MCnt2 update.
                If Mid(Modul, MCnt + 1, 3) = "000" Or Mid(Modul, MCnt + 4, 1) = "W" Then
                    If Mid(Modul, MCnt + 65, 1) = "W" Then
                        NewShort = ("MN " & Trim(Mid(Modul, MCnt + 105, 15)))
                    Else
                        If Trim(Mid(Modul, MCnt + 62)) <> "" Then
                            NewFormID2 = CInt(Mid(Modul, MCnt + 66, 3))
                            NewShort = GetFormName(NewFormID2, True)
                            NewShort = "  [TO] " & (Trim(Mid(NewShort, 1, 20))) & Space(1) & Trim(Mid(NewShort, 21, 20))
                        Else
                            GoTo Cont1
                        End If
                    End If

                    ' Clearing NewTmpName makes the next ordinary record print its action label
                    ' again rather than collapse it.
                    NewTmpName = ""
                    BlockCall = 0
                Else
                    NewShort = ""
                    NewFA = ""
                    NewMode = 0
                    ' Ordinary record layout: caller at 1-3, form ID at 5-7 for types 0 and 1 or
                    ' at 8-10 otherwise, type digit at 11, flag string at 34-49.
                    NewFA = Mid(Modul, MCnt + 34, 16)
                    NewCaller = ""
                    NewID = ""

                    BlockCall = CInt(Mid(Modul, MCnt + 1, 3))
                    BlockType = CInt(Mid(Modul, MCnt + 11, 1))
                    BlockCode = CInt(Mid(Modul, MCnt + 12, 4))
                    Select Case BlockType
                        Case Is < 2
                            NewFormID = CInt(Mid(Modul, MCnt + 5, 3))
                        Case Else
                            NewFormID = CInt(Mid(Modul, MCnt + 8, 3))
                    End Select

                    ' Same caller mapping as for flag records, except that NewID stays empty.
                    Select Case BlockCall
                        Case 991 To 997
                            NewCaller = CallArray(BlockCall - 10).FullName
                        Case Is > 900
                            NewCaller = "HOME"
                        Case Else
                            NewCaller = CallArray(BlockCall).FullName
                    End Select

                    ' Types below 2 name the action from the numeric group GetFormName appends
                    ' after its 40 name characters. Types 4 and 5 start from their HexSLab label,
                    ' and other types start from the five characters at record position 50. After
                    ' that, each flag position holding "2" or "3" adds its HexCLab label.
                    Select Case BlockType
                        Case Is < 2
                            NewActNme = GetFormName(NewFormID, True)
                            NewMode = CInt(Mid(NewActNme, 41))
                            NewShort = HexGetActNameFromFGroup(NewMode, NewFA)
                        Case 4, 5
                            NewShort = HexGetFasrName(BlockType, "HexSLab") & " "
                            ' Type 4 starts checking at index 3 and type 5 at index 4, while other
                            ' types check 1 to 15.
                            For LabCnt = BlockType - 1 To 15
                                Select Case Mid(NewFA, LabCnt + 1, 1)
                                    Case "2", "3"
                                        NewShort = NewShort & HexGetFasrName(LabCnt, "HexCLab") & " "
                                End Select
                            Next LabCnt
                        Case Else
                            NewShort = (Trim(Mid(Modul, MCnt + 50, 5))) & " "
                            For LabCnt2 = 1 To 15
                                Select Case Mid(NewFA, LabCnt2 + 1, 1)
                                    Case "2", "3"
                                        NewShort = NewShort & HexGetFasrName(LabCnt2, "HexCLab") & " "
                                End Select
                            Next LabCnt2
                    End Select


                    ' Consecutive records with the same label show only the indented caller, e.g.
                    ' "LAB A" followed by "   B".
                    If NewShort = NewTmpName Then
                        NewShort = Space(3) & NewCaller
                    Else
                        NewTmpName = NewShort
                        NewShort = NewShort & " " & NewCaller
                    End If
                End If
            End If

            DocLine = ""
            ' Each ModList entry's tag is the 60 characters after this record, the next record's
            ' text; the preview entry keeps this record's first 18 characters instead.
            DocLine = Mid(Modul, MCnt + 62, 60)
            ModList.Add(New ListItem(0, DocLine, NewShort))
            LstModPreview.Items.Add(New ListItem(0, Mid(Modul, MCnt + 1, 18), NewShort))

            ' MCnt2 points at the record after the last one listed, which the closing lines read
            ' as the destination.
            MCnt2 = MCnt + 61
Cont1:
        Next MCnt

        NewShort = ""
        ' A "W" destination adds two fixed lines and returns before the arrangement line.
        If Mid(Modul, MCnt2 + 4, 1) = "W" Then
            NewShort = "TO UNKNOWN"
            ModList.Add(New ListItem(0, "", NewShort))
            NewShort = Space(3) & "MANUAL FORMATION"
            ModList.Add(New ListItem(0, "", NewShort))
            Exit Sub
        End If
        ' BlockType still holds the last ordinary record's type. Types below 3 read the form ID at
        ' positions 5-7, and type 3 reads positions 8-10 through GetFormName(..., False). Any
        ' other type leaves NewShort empty, so a blank line is added.
        Select Case BlockType

            Case Is < 3
                NewFormID2 = CInt(Mid(Modul, MCnt2 + 5, 3))
                NewShort = GetFormName(NewFormID2, True)
                NewShort = Trim(Mid(NewShort, 1, 20)) & Space(1) & Trim(Mid(NewShort, 21, 20))
                NewShort = "TO " & NewShort
            Case 3
                NewFormID2 = CInt(Mid(Modul, MCnt2 + 8, 3))
                NewShort = GetFormName(NewFormID2, False)
                NewShort = Trim(Mid(NewShort, 1, 20)) & Space(1) & Trim(Mid(NewShort, 21, 20))
                NewShort = "TO CT8 " & NewShort
        End Select
        ModList.Add(New ListItem(0, "", NewShort))
        ' Types below 3 name the digit at position 29 through HexRLab; other types read position
        ' 31, where 0 prints OTHER.
        Select Case BlockType
            Case Is < 3
                NewMode = CInt(Mid(Modul, MCnt2 + 29, 1))
                NewShort = Space(3) & HexGetFasrName(NewMode, "HexRLab") & "  ARR."

            Case Else
                NewMode = CInt(Mid(Modul, MCnt2 + 31, 1))
                Select Case NewMode
                    Case 0
                        NewShort = Space(3) & "OTHER ARR."
                    Case Else
                        NewShort = Space(3) & GetArrName(NewMode) & " ARR."
                End Select
        End Select
        ModList.Add(New ListItem(0, "", NewShort))
    End Sub
#End Region

#Region "CallEditor"
#End Region

    ''' <summary>
    ''' Mode 0 hides the panel, clears every tag and counter the session set, including the undo
    ''' marker and both CMLen slots, and returns both scrollbars to 12. Mode 1 loads the groups if
    ''' needed, selects the first label and fills the limit combos before showing the grid. Other
    ''' values do nothing.
    ''' </summary>
    Private Sub CMOnOFF(Mode As Integer)
        'Switch to CombiMode from the MainPage
        On Error Resume Next
        Select Case Mode
            Case 0 'Close
                WShowFrms(False, 0)
                CallBlock = False
                CrtMode = 0
                Exec = 0
                ZMode = 0
                GrdCombiMode.Tag = ""
                BtCMClose.Tag = ""
                CombiLabel1.Content = ""
                CombiLabel2.Content = ""
                CMLimit1.Tag = ""
                CMLimit2.Tag = ""
                CMLen(1) = 0
                CMLen(2) = 0
                CMScroll1.Value = 12
                CMScroll2.Value = 12
                GrdCombiMode.Visibility = Windows.Visibility.Hidden
            Case 1 'Start
                CombiLabel1.Tag = ""
                CombiLabel2.Tag = ""
                ' Groups are queried only while the combo is empty, so reopening keeps the list
                ' already read.
                If LstCMGroups.Items.Count = 0 Then CMListForms(0, False)
                LstCMGroups.SelectedIndex = -1
                ' An empty tag lets the next OK press take a fresh undo snapshot.
                BtCMClose.Tag = ""
                CMSelectLab(1)
                CrtMode = 15
                CMListActs()
                GrdCombiMode.Visibility = Windows.Visibility.Visible
        End Select
    End Sub

    Private Sub CMLabs(sender As Object, e As RoutedEventArgs)
        On Error Resume Next
        Dim tmpLab As Label = sender
        ' The label name's last character picks the slot, so CombiLabel2 selects 2; the string
        ' from Right is converted to Integer on the call.
        CMSelectLab(Right(tmpLab.Name, 1))
    End Sub

    Private Sub CMSelectLab(ind As Integer)
        On Error Resume Next
        Select Case ind
            Case 1
                CombiLabel1.BorderBrush = Brushes.SkyBlue
                CombiLabel2.BorderBrush = Brushes.Transparent
            Case 2
                CombiLabel1.BorderBrush = Brushes.Transparent
                CombiLabel2.BorderBrush = Brushes.SkyBlue
        End Select
        ' CMGetActives reads this tag to decide which limit receives its band pattern.
        GrdCombiMode.Tag = CStr(ind)
    End Sub

    Private Sub CMListActs()
        On Error Resume Next
        Dim cnt As Integer
        CMLimit1.Items.Clear()
        CMLimit2.Items.Clear()
        ' Only indices 0-12 with a positive ActCol entry are offered; each ListItem ID keeps the
        ' action index, and both combos get the same list.
        For cnt = 0 To 12
            If ActCol(cnt) > 0 Then
                CMLimit1.Items.Add(New ListItem(cnt, "", GetActName(cnt, SquForm)))
                CMLimit2.Items.Add(New ListItem(cnt, "", GetActName(cnt, SquForm)))
            End If
        Next cnt
        CMLimit1.SelectedIndex = 0
        CMLimit2.SelectedIndex = 0
    End Sub

    Private Sub CMLab1_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles CombiLabel1.MouseDoubleClick
        On Error Resume Next
        ' Empties the label and its limit's band tag, then makes slot 1 current.
        CombiLabel1.Content = ""
        CombiLabel1.Tag = ""
        CMLimit1.Tag = ""
        CMSelectLab(1)
    End Sub

    Private Sub CMLab2_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles CombiLabel2.MouseDoubleClick
        On Error Resume Next
        CombiLabel2.Content = ""
        CombiLabel2.Tag = ""
        CMLimit2.Tag = ""
        CMSelectLab(2)
    End Sub

    Private Sub CmBtOK_Click(sender As Object, e As RoutedEventArgs) Handles BtCMOK.Click
        On Error Resume Next
        Dim cnt As Integer
        ' A snapshot is taken only on the first OK press after opening. The tag holds the selected
        ' index and the last index as two 3-digit fields, e.g. item 5 of 12 gives "005011", and
        ' ModList receives a copy of every LstRoutine item.
        If BtCMClose.Tag.ToString = "" Then
            BtCMClose.Tag = Format(LstRoutine.SelectedIndex, "000") & Format(LstRoutine.Items.Count - 1, "000")
            ModList.Clear()
            For cnt = 0 To LstRoutine.Items.Count - 1
                ModList.Add(New ListItem(CType(LstRoutine.Items(cnt), ListItem).ListItemID, CType(LstRoutine.Items(cnt), ListItem).ListItemTag, CType(LstRoutine.Items(cnt), ListItem).ListItemNme))
            Next
        End If
        Exec = 9
        CMInitCall()
    End Sub

    Private Sub CmBtClose_Click(sender As Object, e As RoutedEventArgs) Handles BtCMClose.Click
        On Error Resume Next
        ' Restoring before closing discards routine changes made since the first OK press.
        CMUndo()
        CMOnOFF(0)
    End Sub

    Private Sub CMScroll1_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles CMScroll1.ValueChanged
        On Error Resume Next
        ' ValueChanged can fire while the window is still being built, before the label field is
        ' assigned, hence the IsNothing check.
        If Not IsNothing(ScrollLab1) Then ScrollLab1.Content = CMWriteFraction(CInt(CMScroll1.Value))
    End Sub

    Private Sub CMScroll2_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles CMScroll2.ValueChanged
        On Error Resume Next
        If Not IsNothing(ScrollLab2) Then ScrollLab2.Content = CMWriteFraction(CInt(CMScroll2.Value))
    End Sub

    Private Sub ScrollLab1_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles ScrollLab1.MouseDown
        On Error Resume Next
        ' The slider is read only for a slot with nonzero CMLen and while DrawScroll is above
        ' zero.
        If CMLen(1) > 0 And DrawScroll.Value > 0 Then CMGetSlider(1)
    End Sub

    Private Sub ScrollLab2_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles ScrollLab2.MouseDown
        On Error Resume Next
        If CMLen(2) > 0 And DrawScroll.Value > 0 Then CMGetSlider(2)
    End Sub

    ''' <summary>
    ''' Chooses the call editor's combos or the panel's by name. Id 0 loads the formation groups;
    ''' any other id loads that group's formations ordered by Index, selects the first and draws it.
    ''' </summary>
    Sub CMListForms(id As Integer, ToEditor As Boolean)

        'ID = 15 hasn"t name
        'ID = 17 hasn"t name (?)

        Dim FormSet As DataSet = New DataSet
        Dim i As Integer
        Dim FormsEdCombo, GroupEdCombo As ComboBox

        Dim Command As String = ""
        On Error Resume Next
        If ToEditor Then
            GroupEdCombo = CallEditor.FindName("LstCEGroups")
            FormsEdCombo = CallEditor.FindName("LstCEForms")
        Else
            GroupEdCombo = GrdMain.FindName("LstCMGroups")
            FormsEdCombo = GrdMain.FindName("LstCMForms")
        End If

        If IsNothing(GroupEdCombo) Or IsNothing(FormsEdCombo) Then VBeep(1) : Exit Sub
        '-----Initial List Forms Groups ---
        If id = 0 Then
            ' With groups already loaded, id 0, the blank first entry, only hides the drawing and
            ' empties the formation list; no query text is built.
            If GroupEdCombo.Items.Count > 1 Then
                WShowFrms(False, 0)
                FormsEdCombo.Items.Clear()
            Else
                ' Excludes groups 20 and above and groups 15 and 17.
                Command = "SELECT FGroup, Name FROM FormGroups WHERE FGroup < 20 AND NOT FGRoup = 15 AND NOT FGroup = 17 ORDER BY FGroup ASC;"
            End If
        Else
            Command = "SELECT FormID, Name FROM Formations WHERE FGroup = " & id & " ORDER BY Index ASC;"
        End If
        FormsEdCombo.Items.Clear()
        Dim da As OleDbDataAdapter = New OleDbDataAdapter(Command, Connection)
        da.Fill(FormSet, "FGroups")
        Select Case id
            Case 0
                ' The blank first entry carries ID 0, so choosing it routes back through the id 0
                ' branch.
                GroupEdCombo.Items.Add(New ListItem(0, "", Space(12)))
                For i = 0 To FormSet.Tables("FGroups").Rows.Count - 1
                    GroupEdCombo.Items.Add(New ListItem(CInt(FormSet.Tables("FGroups").Rows(i).Item(0)), "", FormSet.Tables("FGroups").Rows(i).Item(1).ToString))
                Next i
                GroupEdCombo.SelectedIndex = -1
            Case Else
                For i = 0 To FormSet.Tables("FGroups").Rows.Count - 1
                    FormsEdCombo.Items.Add(New ListItem(CInt(FormSet.Tables("FGroups").Rows(i).Item(0)), "", FormSet.Tables("FGroups").Rows(i).Item(1).ToString))
                Next i
                FormsEdCombo.SelectedIndex = 0
                WShowFrms(True, 0)
                WShowFormation(CType(FormsEdCombo.SelectedItem, ListItem).ListItemID, -2)
        End Select
        CMLimit1.Focus()
    End Sub

    Private Sub LstCMGroups_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles LstCMGroups.SelectionChanged
        On Error Resume Next
        ' A cleared selection has no item, so this call fails and is skipped.
        CMListForms(CType(LstCMGroups.SelectedItem, ListItem).ListItemID, False)
    End Sub

    Private Sub LstCMForms_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles LstCMForms.SelectionChanged
        On Error Resume Next
        If LstCMForms.SelectedIndex > -1 Then
            WShowFrms(True, 0)
            WShowFormation(CType(LstCMForms.SelectedItem, ListItem).ListItemID, -2)
            ' The Tag keeps the drawn formation's ID so ChkCMFlip_Click can redraw it; it holds
            ' "0" when nothing is selected.
            LstCMForms.Tag = CStr(CType(LstCMForms.SelectedItem, ListItem).ListItemID)
        Else
            WShowFrms(False, 0)
            LstCMForms.Tag = "0"
        End If
        CMLimit1.Focus()
    End Sub

    Private Sub ChkCMFlip_Click(sender As Object, e As RoutedEventArgs) Handles ChkCMFlip.Click
        On Error Resume Next
        WShowFormation(CInt(LstCMForms.Tag.ToString), -2)
    End Sub

#Region " Undo "
    ''' <summary>
    ''' Copies the ModList snapshot back into LstRoutine only when BtCMClose.Tag holds one and
    ''' ModList has more than one entry, then reselects the saved index if it is above 0.
    ''' </summary>
    Private Sub CMUndo() 'Single undo  - click to OK button (if there is an object - restore it)
        On Error Resume Next
        If Not BtCMClose.Tag.ToString = "" And ModList.Count > 1 Then
            Dim cnt, LastIdx As Integer
            Dim SelIdx As Integer = CInt(Mid(BtCMClose.Tag.ToString, 1, 3))
            LastIdx = CInt(Mid(BtCMClose.Tag.ToString, 4, 3))
            LstRoutine.Items.Clear()
            For cnt = 0 To ModList.Count - 1
                LstRoutine.Items.Add(New ListItem(ModList(cnt).ListItemID, ModList(cnt).ListItemTag, ModList(cnt).ListItemNme))
            Next cnt
            If SelIdx > 0 Then LstRoutine.SelectedIndex = SelIdx Else Exit Sub
        End If
    End Sub
#End Region

#Region " Get Actives"
    ''' <summary>
    ''' ACode character 2 is an arrow index into ActTag, character 3 a position code and character 4
    ''' a flag. Level(1..8) starts at 0; bands the arrow covers become 2, and bands the position
    ''' removes drop to 1. The resulting "1"/"0" string goes to the current limit's Tag.
    ''' </summary>
    Private Sub CMGetActives(ACode As String)
        ' Setup init array Level(index) = individual status
        ' Get band string of 8 numbers => Get tag for pushed band
        Dim AlwARR As Boolean  'No arrow command
        Dim Level(8), Cnt As Integer
        Dim PushedBand As String = ""
        On Error Resume Next
        Dim Z As Integer
        'NAVAL FRONT
        If Mid(ACode, 3, 1) = "3" Or Mid(ACode, 4, 1) = "2" Then
            GoTo ActSk1
        End If
        Dim ArIDX As Integer 'Arrow Index
        ArIDX = CInt(Mid(ACode, 2, 1))
        Select Case ArIDX
            Case 0
                AlwARR = True
                ' No arrow marks all eight bands as 2, and AlwARR keeps the Case Else below from
                ' lowering them.
                For Cnt = 1 To 8
                    Level(Cnt) = 2
                Next Cnt
            Case Else
                Dim AStr As Integer
                ' Each digit of ActTag(ArIDX) marks a band and the band four places round,
                ' wrapping past 8: 3 marks 3 and 7, 6 marks 6 and 2.
                For AStr = 1 To Len(ActTag(ArIDX))
                    Z = CInt(Mid(ActTag(ArIDX), AStr, 1))
                    Level(Z) = 2
                    Z = Z + 4
                    If Z > 8 Then Z = Z - 8
                    Level(Z) = 2
                Next AStr
        End Select

        ArIDX = CInt(Mid(ACode, 3, 1))
        'Not Suitable position
        Select Case ArIDX
            Case 1, 2, 5, 6
                Dim AStr As Integer
                For AStr = 1 To Len(ActTag(ArIDX + 6))
                    Z = CInt(Mid(ActTag(ArIDX + 6), AStr, 1))
                    'Line removing only if line have active
                    If Level(Z) = 2 Then
                        Level(Z) = 1
                        Z = Z + 4
                        If Z > 8 Then Z = Z - 8
                        Level(Z) = 1
                    End If
                Next AStr
            Case 7, 8
                Dim AStr As Integer
                For AStr = 1 To Len(ActTag(ArIDX + 2))
                    Z = CInt(Mid(ActTag(ArIDX + 2), AStr, 1))
                    'Line removing only if line have active
                    If Level(Z) = 2 Then
                        Level(Z) = 1
                        Z = Z + 4
                        If Z > 8 Then Z = Z - 8
                        Level(Z) = 1
                    End If
                Next AStr
            ' The remaining position codes (0, 4, 9) drop every marked band to 1 when an arrow was
            ' given.
            Case Else
                If Not AlwARR Then
                    For Cnt = 1 To 8
                        If Level(Cnt) = 2 Then Level(Cnt) = 1
                    Next Cnt
                End If
        End Select
ActSk1:
        'Get global code
        PushedBand = ""
        ' Level 1 writes "1" and levels 0 and 2 write "0"; e.g. if ActTag(ArIDX) were "13" with
        ' position 0, bands 1, 3, 5 and 7 go to 2 and then 1, giving "10101010".
        For Cnt = 1 To 8
            Select Case Level(Cnt)
                Case 1
                    PushedBand = PushedBand & "1"
                Case 0, 2
                    PushedBand = PushedBand & "0"
            End Select
        Next Cnt
        ' An all-zero band is treated as every band pushed.
        If PushedBand = "00000000" Then PushedBand = "11111111"
        '---Fix Active---
        Select Case GrdCombiMode.Tag.ToString
            Case "1" : CMLimit1.Tag = PushedBand 'Fix Active to Tag
            Case "2" : CMLimit2.Tag = PushedBand
        End Select
    End Sub
#End Region


End Class
