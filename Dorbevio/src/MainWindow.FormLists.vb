' Fills the formation-group and formation combo boxes from the OleDb database and loads the chosen
' formation, switching every query and state variable between the square tables and the hex tables
' by HexMode, where -1 means square. ListFGroups fills ComFGroups and then calls ListForms, which
' fills ComForms and, when asked to show, calls InitForm; a formation picked by hand reaches
' InitForm through ComForms_SelectionChanged. The shared Immune flag stays set while the lists are
' rebuilt, so the selection events raised by clearing and refilling ComForms do not reload a
' formation. Other members copy formation or call lists to the clipboard, rearm the timer after a
' resize, drag the window, size the main grid and switch the panels between modes.
Imports System.Data
Imports System.Data.OleDb
Imports System.Speech.Synthesis
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media


Partial Public Class MainWindow
    Inherits System.Windows.Window

    Private Sub ComForms_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles ComForms.SelectionChanged

        On Error Resume Next
        ' Clearing the list raises this event with index -1, so that case returns at once.
        If ComForms.SelectedIndex < 0 Then Exit Sub
        Dim J As Integer
        J = DirectCast(ComForms.Items(ComForms.SelectedIndex), ListItem).ListItemID

        ComForms.Tag = CStr(J)
        ' While loading or while a list is being rebuilt, only the Tag is updated and no formation
        ' is loaded or broadcast.
        If IsLoad = False And Immune = False Then
            Select Case HexMode
                Case -1
                    SquForm = J
                Case Else
                    HexForm = J
            End Select

            ' SquForm takes the selected ID in both modes, so the chat message below carries the
            ' new ID either way.
            SquForm = J
            InitForm(J)
            If Chat = 1 And ChatBlock = False Then
                ' The message is "II", the ID padded to three digits (7 becomes "007"), the
                ' current state fields, the user name padded to 15 characters, and the fixed text
                ' XYZ.
                ChatSend("II" & Format(SquForm, "000") & SelArr & RotB & RotG & BPlace & GPlace & Flipped & _
                    UserName.PadRight(15) & "XYZ")
            End If

        End If
        ' Runs whether or not a formation was reloaded above.
        If Checkers = True Then WriteCheckers()

    End Sub

    ''' <summary>
    ''' A positive FGroup selects that group in ComFGroups, while zero or a negative value leaves no
    ''' group selected but still lists formations for the value as passed; only SelMode 2 makes
    ''' ListForms load a formation.
    ''' </summary>
    Private Sub ListFGroups(ByVal FGroup As Integer, ByVal FormID As Integer, ByVal SelMode As Integer)

        Dim k As Integer
        Dim l As Integer
        Dim s4 As Integer = -1
        Dim da2 As OleDb.OleDbDataAdapter
        Dim ds2 As New DataSet
        Dim str2 As String = ""
        Dim ShowForm As Boolean = False

        On Error Resume Next
        Immune = True

        ComFGroups.Items.Clear()
        If SelMode = 2 Then
            ShowForm = True
            ' With SelMode 2 a FormID of 0 becomes 2, so ListForms looks for formation 2 instead
            ' of simply taking the first row.
            If FormID = 0 Then FormID = 2
        End If
        Select Case HexMode
            Case -1
                ' Square mode lists groups below 20 except 15 and 17.
                str2 = "SELECT FGroup, Name FROM FormGroups WHERE FGroup < 20 AND NOT FGRoup = 15 AND NOT FGroup = 17 ORDER BY FGroup ASC;"
            Case Else
                ' AND binds tighter than OR, so the Index < 49 limit applies only to rows whose
                ' CTText is 'HH'; rows with 'H' are listed whatever their Index.
                str2 = "SELECT FGroup, Name FROM FormGroups  WHERE CTText = 'H' OR CTText = 'HH' AND Index < 49 ORDER BY Index;"

        End Select
        da2 = New OleDbDataAdapter(str2, Connection)
        da2.Fill(ds2, "FGroups")
        For k = 0 To ds2.Tables("FGroups").Rows.Count - 1
            l = CInt(ds2.Tables("FGroups").Rows(k)(0))

            ' s4 stays -1 when the group is not in the result, which leaves nothing selected.
            If l = Math.Abs(FGroup) Then s4 = k
            ComFGroups.Items.Add(New ListItem(CInt(ds2.Tables("FGroups").Rows(k)(0)), "", ds2.Tables("FGroups").Rows(k)(1).ToString))

        Next k
        ComFGroups.Tag = CStr(Math.Abs(FGroup))
        If FGroup > 0 Then ComFGroups.SelectedIndex = s4 Else ComFGroups.SelectedIndex = -1
        ListForms(FGroup, FormID, ShowForm)
        Immune = False


    End Sub
    ''' <summary>
    ''' Show decides whether the chosen formation is stored as the current one, loaded and
    ''' broadcast, or only listed.
    ''' </summary>
    Public Sub ListForms(ByVal FGroup As Integer, ByVal FormID As Integer, ByVal Show As Boolean)

        Dim k As Integer
        Dim l As Integer
        Dim s4 As Integer = 0
        Dim da2 As OleDb.OleDbDataAdapter
        Dim ds2 As New DataSet
        Dim str2 As String = ""

        On Error Resume Next
        Immune = True
        ComForms.Items.Clear()
        Select Case HexMode
            Case -1
                str2 = "SELECT FormID, Name FROM Formations WHERE FGroup = " & FGroup & " ORDER BY Index ASC;"
            Case Else
                str2 = "SELECT FormID, Name FROM HexForms WHERE FGroup = " & FGroup & " ORDER BY Index;"
        End Select
        da2 = New OleDbDataAdapter(str2, Connection)
        da2.Fill(ds2, "Forms")

        For k = 0 To ds2.Tables("Forms").Rows.Count - 1
            l = CInt(ds2.Tables("Forms").Rows(k)(0))
            ' s4 starts at 0, so a positive FormID missing from the group selects the first row.
            If l = Math.Abs(FormID) Then s4 = k
            ComForms.Items.Add(New ListItem(l, "", ds2.Tables("Forms").Rows(k)(1).ToString))

        Next k
        Select Case FormID
            ' FormID 0 takes the first row's ID, so Tag and InitForm get a real ID; on an empty
            ' list the lookup fails and On Error Resume Next leaves FormID at 0. A negative FormID
            ' matches neither case and leaves nothing selected.
            Case 0 : ComForms.SelectedIndex = 0 : FormID = DirectCast(ComForms.Items(0), ListItem).ListItemID
            Case Is > 0 : ComForms.SelectedIndex = s4
        End Select
        ComForms.Tag = CStr(Math.Abs(FormID))
        If Show Then
            Select Case HexMode
                Case -1
                    SquForm = FormID
                Case Else
                    HexForm = FormID
            End Select

            InitForm(FormID)
            If Chat = 1 And ChatBlock = False Then ChatSend("II" & Format(SquForm, "000") & SelArr & RotB & RotG & BPlace & GPlace & Flipped & _
                UserName.PadRight(15) & "XYZ")

        End If
        Immune = False
    End Sub

    ''' <summary>
    ''' Square mode defers to ReviseArr and calls YStart only when it returns True. Hex mode reads
    ''' the formation's row and builds HexState from the first six characters of its arrangement
    ''' tag: each "1" appends the next odd number and each "2" the next even one, so a tag "1122"
    ''' gives 1, 3, 2, 4 and HexState "1324".
    ''' </summary>
    Private Sub InitForm(ByVal FormID As Integer)

        Dim InitAdp As OleDbDataAdapter
        Dim InitSet As DataSet
        Dim TagPos As Integer
        Dim ColList, ShowStr, ArrTag As String
        Dim Arr As Boolean
        Dim ColCtr, Ctr As Integer

        On Error Resume Next
        LastListCalls = ""

        Select Case HexMode
            Case -1
                Arr = ReviseArr(FormID, True)
                SelArr = NormArr
                ResetFasr()
                ShowState(0, 0)
                ListCalls(0)
                CheckOuts(SquForm)

                If Arr Then YStart()

            Case Else
                HexForm = FormID
                ' Unlike the square branch, hex mode sets HexForm here itself, so direct callers
                ' need not set it first.
                CTForm = 0
                SelArr = 1
                ResetFasr()

                InitSet = New DataSet
                ShowStr = ""

                ShowStr = "SELECT * FROM HexForms WHERE FormID = " & HexForm & ";"
                InitAdp = New OleDb.OleDbDataAdapter(ShowStr, Connection)
                InitAdp.Fill(InitSet, "Forms")
                ColList = InitSet.Tables("Forms").Rows(0)(26).ToString
                ' Only the first character of this field is used, as the number passed to
                ' HexGetArrTag.
                ArrTag = HexGetArrTag(CInt(Mid(ColList, 1, 1)))
                ColCtr = -1
                Ctr = 0
                HexState = ""

                For TagPos = 1 To 6
                    Select Case Mid(ArrTag, TagPos, 1)

                        Case "1" : ColCtr += 2 : HexState += CStr(ColCtr)
                        Case "2" : Ctr += 2 : HexState += CStr(Ctr)
                    End Select

                Next TagPos
                ' HexState must be complete before it is shown and before the calls and outs are
                ' checked.
                HexShowState("", 3)
                ListCalls(0)
                CheckOuts(HexForm)

        End Select

    End Sub
    ''' <summary>
    ''' Each line holds the ID padded to three digits, two spaces, the name, a space and the
    ''' description, ordered by group or by ID; the whole text replaces the clipboard contents.
    ''' </summary>
    Public Sub GetListOfForms(ByVal ByGroup As Boolean)
        Dim k As Integer
        Dim da2 As OleDb.OleDbDataAdapter
        Dim ds2 As New DataSet
        Dim str2 As String = ""
        Dim ListStr As String = ""

        On Error Resume Next
        Select Case HexMode
            Case -1
                str2 = "SELECT FormID, Name, Description, FGroup FROM Formations"
            Case Else
                str2 = "SELECT FormID, Name, Description, FGroup FROM HexForms"
        End Select

        If ByGroup = True Then
            str2 &= " ORDER BY FGroup ASC;"
        Else
            str2 &= " ORDER BY FormID ASC;"
        End If
        da2 = New OleDbDataAdapter(str2, Connection)
        da2.Fill(ds2, "Forms")

        For k = 0 To ds2.Tables("Forms").Rows.Count - 1
            ListStr &= Format(CInt(ds2.Tables("Forms").Rows(k)(0)), "000")

            ListStr &= "  " & ds2.Tables("Forms").Rows(k)(1).ToString
            ListStr &= " " & ds2.Tables("Forms").Rows(k)(2).ToString & vbCrLf
        Next k
        Clipboard.SetText(ListStr)
        VBeep(4)
    End Sub
    Public Sub GetListOfCalls(ByVal ByName As Boolean)
        Dim k As Integer
        Dim da2 As OleDb.OleDbDataAdapter
        Dim ds2 As New DataSet
        Dim str2 As String = ""
        Dim ListStr As String = ""

        On Error Resume Next
        Select Case HexMode
            Case -1
                ' Square mode takes calls whose Hex value is below 2 and hex mode those equal to
                ' 2, both limited to IDs below 1300.
                str2 = "SELECT CallID, Spk FROM Calls WHERE CallID < 1300 and Hex < 2"
            Case Else
                str2 = "SELECT CallID, Spk FROM Calls WHERE CallID < 1300 and Hex = 2"

        End Select
        If ByName = True Then
            str2 &= " ORDER BY Spk ASC;"
        Else
            str2 &= " ORDER BY CallID ASC;"
        End If
        da2 = New OleDbDataAdapter(str2, Connection)
        da2.Fill(ds2, "Forms")

        For k = 0 To ds2.Tables("Forms").Rows.Count - 1
            ' "000" pads to at least three digits, so 5 becomes "005" while 1250 stays "1250".
            ListStr &= Format(CInt(ds2.Tables("Forms").Rows(k)(0)), "000")

            ListStr &= "  " & ds2.Tables("Forms").Rows(k)(1).ToString & vbCrLf
        Next k
        Clipboard.SetText(ListStr)
        VBeep(4)
    End Sub
    ''' <summary>
    ''' Unless Scaling is set, a resize arms MainTimer with a 2000 ms interval and stores the same
    ''' value as text in its Tag.
    ''' </summary>
    Private Sub MainWindow_SizeChanged(ByVal sender As Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        On Error Resume Next

        If Scaling = False Then
            MainTimer.Interval = New TimeSpan(0, 0, 0, 0, 2000)
            MainTimer.Tag = "2000"
            MainTimer.Start()
        End If
    End Sub
    Private Sub Window_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        ' A left press on the window's own background (GrdMain, not a control on it) moves the window.
        If e.ChangedButton = System.Windows.Input.MouseButton.Left And e.OriginalSource Is GrdMain Then DragMove()
    End Sub
    ''' <summary>
    ''' col and row are Integers tested as Booleans, so 0 leaves that dimension unchanged; any other
    ''' value adds or removes definitions at the end until the count equals it. With 3 columns, col
    ''' 5 adds two and col 2 removes the one at index 2.
    ''' </summary>
    Private Sub FormatMainGrid(ByVal col As Integer, ByVal row As Integer)
        On Error Resume Next

        Dim k As Integer
        If col Then
            If GrdMain.ColumnDefinitions.Count < col Then
                For k = GrdMain.ColumnDefinitions.Count To col - 1
                    GrdMain.ColumnDefinitions.Add(New ColumnDefinition)
                Next k
            End If
            If GrdMain.ColumnDefinitions.Count > col Then
                ' Removing from the last index downward keeps every index the loop visits valid.
                For k = GrdMain.ColumnDefinitions.Count - 1 To col Step -1
                    GrdMain.ColumnDefinitions.RemoveAt(k)
                Next k
            End If
        End If
        If row Then
            If GrdMain.RowDefinitions.Count < row Then
                For k = GrdMain.RowDefinitions.Count To row - 1
                    GrdMain.RowDefinitions.Add(New RowDefinition)
                Next k
            End If
            If GrdMain.RowDefinitions.Count > row Then
                For k = GrdMain.RowDefinitions.Count - 1 To row Step -1
                    GrdMain.RowDefinitions.RemoveAt(k)
                Next k
            End If
        End If

    End Sub
    ''' <summary>
    ''' Applies the current HexMode to the window: the hex controls are set up once, the lists are
    ''' rebuilt with group 1 and formation 2, and the panels are switched. SelMode 1 lists without
    ''' loading, and because Immune is set during the rebuild, the selection change does not load
    ''' formation 2 either.
    ''' </summary>
    Private Sub HexOnOff()

        On Error Resume Next
        LastListCalls = ""
        ' An empty ComHexBRot shows the hex controls have not been set up yet.
        If ComHexBRot.Items.Count = 0 Then HexInitialize()
        ListFGroups(1, 2, 1)

        SetVisibility(True)
        Select Case HexMode

            Case -1
                ' The flow grid is shown in square mode only when FlowOn is positive, and is
                ' always hidden in hex mode.
                If FlowOn > 0 Then GrdFlow.Visibility = Visibility.Visible

                GrdActives.Visibility = Visibility.Visible
                GrdHexActives.Visibility = Visibility.Hidden

                GrdCTActives.Visibility = Visibility.Hidden
                GrdZActives.Visibility = Visibility.Hidden
                GrdHexShadow.Visibility = Visibility.Hidden
                GrdHexFasr.Visibility = Visibility.Hidden
                LbHexCT.Content = "CRaMS"
                LbCrams.Content = ""


                Num15.BorderBrush = Brushes.Transparent
                Num16.BorderBrush = Brushes.Transparent
                Num25.BorderBrush = Brushes.Transparent
                Num26.BorderBrush = Brushes.Transparent

                Routines.OptSelectSquare.IsChecked = True
                BordModules.Visibility = Visibility.Visible

                BordInsert.Visibility = Visibility.Visible
                BordRemove.Visibility = Visibility.Visible
                BtModInsert.IsEnabled = True
                BtModAppend.IsEnabled = True


            Case Else
                GrdFlow.Visibility = Visibility.Hidden
                GrdActives.Visibility = Visibility.Hidden
                GrdHexActives.Visibility = Visibility.Visible

                GrdCTActives.Visibility = Visibility.Hidden
                GrdZActives.Visibility = Visibility.Hidden
                GrdHexShadow.Visibility = Visibility.Hidden
                GrdHexFasr.Visibility = Visibility.Hidden
                LbHexCT.Content = ""
                LbCrams.Content = ""
                Routines.OptSelectHex.IsChecked = True

                ' Hex mode hides the insert and remove borders and disables inserting and
                ' appending modules, and square mode restores them.
                BordInsert.Visibility = Visibility.Hidden
                BordRemove.Visibility = Visibility.Hidden
                BtModInsert.IsEnabled = False
                BtModAppend.IsEnabled = False
        End Select

    End Sub


End Class
