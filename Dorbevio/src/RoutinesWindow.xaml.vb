Imports System.ComponentModel
Imports System.Data
Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

''' <summary>
''' The routines library: lists the saved routines of the Modules (square) or HexModules
''' (rectangle) table, previews one, loads it into the main window or appends or inserts it there,
''' renames it, and imports and exports routines. Saving the main window's routine is
''' MainWindow.SavedRoutine, which reads this window's GetQuery.
''' </summary>
Partial Public Class RoutinesWindow

    Dim Main As MainWindow = Application.Current.MainWindow
    Dim WinHeight As Integer = 340
    Dim WinWidth As Integer = 300
    Dim RoutLoaded As Boolean
    Dim IsBlocked As Boolean
    Dim IsImport As Boolean
    ''' <summary>
    ''' Program index in the Messenger's ComSetProg list, then the type ID: the form that
    ''' SavedRoutine reads back from the main window's BtRoutOpen.Tag.
    ''' </summary>
    Dim PrevTag As String = ""
    ''' <summary>
    ''' The program IDs in the order of the Messenger's ComSetProg list.
    ''' </summary>
    Dim ProgIDs() As Integer = {0, 1, 2, 3, 4, 7, 9}

    Private Sub Routines_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles Me.Closing
        On Error Resume Next
        ' Unless the program is shutting down, closing only hides the window so that the same
        ' instance is reused. RoutOpened 1 is a hidden window, 2 an open one.
        If ShutDown Then Exit Sub
        e.Cancel = True
        If Not EditCleared() Then Exit Sub
        ClearPreview()
        Hide()
        RoutOpened = 1
    End Sub

    Public Sub ShowRoutines()
        On Error Resume Next
        RoutLoaded = True
        RoutFormat()
        UpdateSelection()
        RoutOpened = 2
        Show()
        Activate()
    End Sub

    ''' <summary>
    ''' The library layout: the import/export panel is closed and the window sized and placed.
    ''' </summary>
    Public Sub RoutFormat()
        On Error Resume Next
        GrdImport.Visibility = Visibility.Hidden
        LstImport.Items.Clear()
        RoutSize()
    End Sub

    Public Sub RoutSize()
        On Error Resume Next
        Me.Height = Scale * WinHeight
        Me.Width = Scale * WinWidth
        Me.FontSize = 11 * Scale
        Left = Main.Left + Main.GrdRoutList.ActualWidth + Main.GrdFloor.ActualWidth + 20
        Top = Main.Top + 60
    End Sub

    ''' <summary>
    ''' Ctrl is "Squ" or "Hex" followed by "Cust" (custom routines, ModID above 0) or "Samp"
    ''' (samples, ModID below -99). The columns come in the order SavedRoutine writes them: ModID,
    ''' routine string, name, program, type. The text ends in a space so that the caller can append
    ''' "AND ..." or "ORDER BY ...".
    ''' </summary>
    Public Function GetQuery(ByVal Ctrl As String) As String
        Dim Query As String = "SELECT ModID, Code, Name, CGroup, MType FROM "
        If Mid(Ctrl, 1, 3) = "Hex" Then Query &= "HexModules " Else Query &= "Modules "
        If Mid(Ctrl, 4) = "Samp" Then Query &= "WHERE ModID < -99 " Else Query &= "WHERE ModID > 0 "
        Return Query
    End Function

    Private Function SelTable() As String
        If OptSelectHex.IsChecked = True Then Return "Hex" Else Return "Squ"
    End Function

    Private Function SelCtrl(ByVal ModID As Integer) As String
        If ModID < 0 Then Return SelTable() & "Samp" Else Return SelTable() & "Cust"
    End Function

    Private Function ProgTag(ByVal Row As DataRow) As String
        Dim Ind As Integer = Array.IndexOf(ProgIDs, CInt(Val(Row(3).ToString)))
        If Ind < 0 Then Ind = 0
        Return CStr(Ind) & CStr(Val(Row(4).ToString))
    End Function

    ''' <summary>
    ''' Lists the custom routines, then the samples, of the selected table by name. The previewed
    ''' routine stays selected.
    ''' </summary>
    Public Sub UpdateSelection()
        Dim Ds As New DataSet
        Dim Ad As OleDbDataAdapter
        On Error Resume Next
        IsBlocked = True
        LstRout.Items.Clear()
        For Each Kind As String In {"Cust", "Samp"}
            Ad = New OleDbDataAdapter(GetQuery(SelTable() & Kind) & "ORDER BY Name ASC;", Connection)
            Ad.Fill(Ds, Kind)
            For Each Row As DataRow In Ds.Tables(Kind).Rows
                LstRout.Items.Add(New ListItem(CInt(Row(0)), ProgTag(Row), Row(2).ToString))
                If CInt(Row(0)) = CrtRoutID Then LstRout.SelectedIndex = LstRout.Items.Count - 1
            Next
        Next
        IsBlocked = False
    End Sub

    Private Sub OptSelect(ByVal sender As Object, ByVal e As RoutedEventArgs)
        On Error Resume Next
        ' The main window sets these options with Immune held and then lists by itself.
        If Immune Or Not RoutLoaded Then Exit Sub
        ClearPreview()
        UpdateSelection()
    End Sub

    Private Sub LstRout_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs) Handles LstRout.SelectionChanged
        Dim ModID As Integer
        On Error Resume Next
        If IsBlocked Or LstRout.SelectedIndex = -1 Then Exit Sub
        ' The click is read first: saving a pending rename lists the routines again and reselects
        ' the one in the preview.
        ModID = CType(LstRout.SelectedItem, ListItem).ListItemID
        If EditCleared() Then
            LoadRoutine(ModID, False)
            Exit Sub
        End If
        ' A cancelled prompt puts the selection back on the routine still in the preview.
        IsBlocked = True
        LstRout.SelectedIndex = -1
        For Each Item As ListItem In LstRout.Items
            If Item.ListItemID = CrtRoutID Then LstRout.SelectedItem = Item
        Next
        IsBlocked = False
    End Sub

    ''' <summary>
    ''' Reads a routine into the preview. Choreo False reads ModID from the selected table. Choreo
    ''' True reads ModID from PlayMods (the Player's collections); ModID 0 takes the routine string
    ''' from Msg, as the Player and a network session hand it over.
    ''' </summary>
    Public Sub LoadRoutine(ByVal ModID As Integer, ByVal Choreo As Boolean)
        Dim Ds As New DataSet
        Dim Ad As OleDbDataAdapter
        Dim Code As String = ""
        On Error Resume Next
        ClearPreview()
        IsBlocked = True
        If ModID = 0 Then
            Code = Msg
        ElseIf Choreo Then
            Ad = New OleDbDataAdapter("SELECT * FROM PlayMods WHERE ModID = ?;", Connection)
            Ad.SelectCommand.Parameters.AddWithValue("ModID", ModID)
            Ad.Fill(Ds, "Mods")
            Code = Ds.Tables("Mods").Rows(0).Item(5).ToString
            BoxRoutName.Text = Ds.Tables("Mods").Rows(0).Item(4).ToString
        Else
            Ad = New OleDbDataAdapter(GetQuery(SelCtrl(ModID)) & "AND ModID = ?;", Connection)
            Ad.SelectCommand.Parameters.AddWithValue("ModID", ModID)
            Ad.Fill(Ds, "Mods")
            Code = Ds.Tables("Mods").Rows(0).Item(1).ToString
            BoxRoutName.Text = Ds.Tables("Mods").Rows(0).Item(2).ToString
            PrevTag = ProgTag(Ds.Tables("Mods").Rows(0))
            CrtRoutID = ModID
        End If
        PreviewRows(Code)
        IsBlocked = False
    End Sub

    ''' <summary>
    ''' Builds the preview in the layout of the main window's routine list: the start formation,
    ''' the arrangement row holding the first record, one row per call holding the record after
    ''' it, then the end formation and arrangement. A record is a letter (M, T, L or Z) followed by
    ''' a tag whose first three characters are digits; plain tags are 18 characters long.
    ''' </summary>
    Private Sub PreviewRows(ByVal Code As String)
        Dim Recs As New List(Of String)
        Dim Pos, Nxt, CallID, Form As Integer
        Dim Rec, Acts, PrevActs, RowText As String
        On Error Resume Next
        Pos = 1
        Do While Pos < Len(Code)
            Nxt = Pos + 19
            Do While Nxt <= Len(Code) AndAlso Not (InStr("MTLZ", Mid(Code, Nxt, 1)) > 0 AndAlso IsNumeric(Mid(Code, Nxt + 1, 3)))
                Nxt += 1
            Loop
            Recs.Add(Mid(Code, Pos + 1, Nxt - Pos - 1))
            Pos = Nxt
        Loop
        If Recs.Count < 2 Then Exit Sub
        LstRoutPreview.Items.Add(New ListItem(0, "", FormText(Recs(0))))
        LstRoutPreview.Items.Add(New ListItem(0, Recs(0), ArrText(Recs(0))))
        PrevActs = ""
        For I As Integer = 0 To Recs.Count - 2
            Rec = Recs(I)
            MsgCode = 0
            If Mid(Rec, 4, 1) = "W" Then
                RowText = "MN " & Trim(Mid(Rec, 30, 18))
            Else
                CallID = CInt(Mid(Rec, 1, 3))
                Form = CInt(Mid(Rec, 5, 3))
                If HexMode = -1 Then
                    ' GetBeatsAndName gives the beats through MsgCode. The actives are written only
                    ' when they change, as ListMod does.
                    RowText = Main.GetBeatsAndName(CallID, Form, False)
                    Acts = Main.GetActNameFromCode(Mid(Rec, 9, 3), Form, False)
                    If Acts = PrevActs Then RowText = Space(3) & RowText Else RowText = Acts & " " & RowText
                    PrevActs = Acts
                Else
                    RowText = Main.GetBeatsAndName(CallID, 998, False)
                End If
            End If
            LstRoutPreview.Items.Add(New ListItem(MsgCode, Recs(I + 1), RowText))
        Next
        Rec = Recs(Recs.Count - 1)
        LstRoutPreview.Items.Add(New ListItem(0, "", "TO " & FormText(Rec)))
        LstRoutPreview.Items.Add(New ListItem(0, "", ArrText(Rec)))
    End Sub

    Private Function FormText(ByVal Rec As String) As String
        Dim Nme As String
        On Error Resume Next
        Nme = Main.GetFormName(CInt(Mid(Rec, 5, 3)), HexMode > -1)
        Return Trim(Mid(Nme, 1, 20)) & " " & Trim(Mid(Nme, 21, 20))
    End Function

    ''' <summary>
    ''' A square tag holds its 1-based arrangement digit at character 8, a hex tag its FASR index
    ''' at character 29 (as ShowMemFormation reads them).
    ''' </summary>
    Private Function ArrText(ByVal Rec As String) As String
        On Error Resume Next
        If HexMode > -1 Then Return Space(3) & Main.HexGetFasrName(CInt(Mid(Rec, 29, 1)), "HexRLab") & "  ARR."
        Main.ReviseArr(CInt(Mid(Rec, 5, 3)), False)
        Return Space(3) & Main.GetArrName(TempArrC(CInt(Mid(Rec, 8, 1)) - 1)) & "  ARR."
    End Function

    ''' <summary>
    ''' Puts the previewed routine into the main window's routine list and shows its start. Choreo
    ''' True (Player, network session) leaves the main window's routine unnamed as a saved routine,
    ''' so that saving it asks for a new one.
    ''' </summary>
    Public Sub ShowInMain(ByVal ModID As Integer, ByVal Choreo As Boolean)
        On Error Resume Next
        If LstRoutPreview.Items.Count < 4 Then Exit Sub
        Main.RoutReset()
        IsLoad = True
        For Each Row As ListItem In LstRoutPreview.Items
            Main.LstRoutine.Items.Add(New ListItem(Row.ListItemID, Row.ListItemTag, Row.ListItemNme))
        Next
        IsLoad = False
        If BoxRoutName.Text <> "" Then Main.BoxRoutine.Text = BoxRoutName.Text
        If Not Choreo Then
            Main.BoxRoutine.Tag = CStr(ModID)
            Main.BtRoutOpen.Tag = PrevTag
        End If
        ' Selecting the first call shows the formation and FASR the routine starts from.
        Main.LstRoutine.SelectedIndex = 2
    End Sub

    Public Sub ClearPreview()
        On Error Resume Next
        IsBlocked = True
        LstRoutPreview.Items.Clear()
        LstRout.SelectedIndex = -1
        BoxRoutName.Text = ""
        IsBlocked = False
        PrevTag = ""
        CrtRoutID = 0
        BtRoutSave.Tag = ""
        BtRoutSave.Background = Brushes.LightGray
    End Sub

    ''' <summary>
    ''' True when the preview holds no unsaved change, or the user saved or dropped it; False when
    ''' the user cancelled.
    ''' </summary>
    Public Function EditCleared() As Boolean
        On Error Resume Next
        If BtRoutSave.Tag.ToString <> "X" Then Return True
        Msg = "Save the changes made in Routines to" & vbNewLine & vbNewLine & "'" & BoxRoutName.Text & "'?"
        Main.CallMessage(2, 13, 4, "Routines", "")
        Select Case MsgCode
            Case 1 : Return False
            Case 4 : SavePreview()
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Writes the previewed routine's name back to its row. As in SavedRoutine, only an admin
    ''' writes a sample.
    ''' </summary>
    Public Sub SavePreview()
        Dim Ds As New DataSet
        Dim Ad As OleDbDataAdapter
        Dim Cmd As OleDbCommandBuilder
        On Error GoTo CleanUp
        If CrtRoutID = 0 Or Trim(BoxRoutName.Text) = "" Then Exit Sub
        If CrtRoutID < 0 And Admin = 0 Then
            Msg = "Cannot save Sample routine."
            Main.CallMessage(1, 2, 2, "Routines", "")
            Exit Sub
        End If
        Ad = New OleDbDataAdapter(GetQuery(SelCtrl(CrtRoutID)) & "AND ModID = ?;", Connection)
        Ad.SelectCommand.Parameters.AddWithValue("ModID", CrtRoutID)
        Ad.Fill(Ds, "Mods")
        Cmd = New OleDbCommandBuilder(Ad)
        Cmd.QuotePrefix = "["
        Cmd.QuoteSuffix = "]"
        Ds.Tables("Mods").Rows(0).Item(2) = Trim(BoxRoutName.Text)
        Ad.Update(Ds, "Mods")
        BtRoutSave.Tag = ""
        BtRoutSave.Background = Brushes.LightGray
        UpdateSelection()
        Exit Sub
CleanUp:
        Msg = "Error saving routine. Please check result."
        Main.CallMessage(3, 2, 2, "Routines", "")
    End Sub

    Private Sub BoxRoutName_TextChanged(ByVal sender As Object, ByVal e As TextChangedEventArgs) Handles BoxRoutName.TextChanged
        On Error Resume Next
        ' A typed change to a library routine marks the save button, as SaveFlag does in the main
        ' window.
        If IsBlocked Or CrtRoutID = 0 Then Exit Sub
        BtRoutSave.Tag = "X"
        BtRoutSave.Background = Brushes.LightSalmon
    End Sub

    ''' <summary>
    ''' Appending and inserting replay the previewed calls through the main window's AppMod, from
    ''' its module preview. Only square routines that start in the formation the main routine has
    ''' at that point are replayed, and, as the Modules panel lists them, only when every record
    ''' but the last has "." at character 4 and no "C" at character 19 (no manual, asymmetric,
    ''' Z-mode or combination calls).
    ''' </summary>
    Private Function SetModPreview(ByVal LInd As Integer) As Boolean
        Dim Rows As ItemCollection = LstRoutPreview.Items
        On Error GoTo NotSet
        If HexMode <> -1 Or LInd < 2 Or Rows.Count < 4 Then GoTo NotSet
        For L As Integer = 1 To Rows.Count - 4
            If Mid(CType(Rows(L), ListItem).ListItemTag, 4, 1) <> "." Or Mid(CType(Rows(L), ListItem).ListItemTag, 19, 1) = "C" Then GoTo NotSet
        Next
        If Mid(CType(Main.LstRoutine.Items(LInd - 1), ListItem).ListItemTag, 5, 3) <> Mid(CType(Rows(1), ListItem).ListItemTag, 5, 3) Then
            Msg = "This routine starts from another formation than the main window's routine at that point."
            Main.CallMessage(1, 2, 2, "Routines", "")
            Return False
        End If
        ' A call's own record is the tag of the row above it.
        Main.LstModPreview.Items.Clear()
        For L As Integer = 1 To Rows.Count - 4
            Main.LstModPreview.Items.Add(New ListItem(0, CType(Rows(L), ListItem).ListItemTag, CType(Rows(L + 1), ListItem).ListItemNme))
        Next
        Main.GrdModules.Tag = CStr(LInd)
        Return True
NotSet:
        Main.VBeep(5)
        Return False
    End Function

    Public Sub AppendRoutineWaiting()
        On Error Resume Next
        Main.RoutFinish()
        If SetModPreview(Main.LstRoutine.Items.Count - 2) Then Main.AppMod(1)
    End Sub

    Public Sub InsertRoutineWaiting()
        On Error Resume Next
        If SetModPreview(Main.LstRoutine.SelectedIndex) Then Main.AppMod(2)
    End Sub

    ''' <summary>
    ''' Lists the routines of a routines file that the user picks, for import into the selected
    ''' table.
    ''' </summary>
    Public Sub ListImport()
        Dim Txt As String
        On Error Resume Next
        IsImport = True
        LstImport.Items.Clear()
        Txt = OpenFile("drf", "Routines")
        If Txt = "" Then Exit Sub
        If Mid(Txt, 1, 22) <> "DORBEVIO ROUTINES FILE" Then
            Msg = "This is not a Dorbevio Routines File."
            Main.CallMessage(1, 2, 2, "Import Routines", "")
            Exit Sub
        End If
        ' After the header line, one routine a line: name, program ID, type ID and routine string,
        ' separated by tabs.
        For Each Line As String In Split(Txt, vbCrLf)
            If UBound(Split(Line, vbTab)) = 3 Then LstImport.Items.Add(New ListItem(0, Line, Split(Line, vbTab)(0)))
        Next
        LstImport.SelectAll()
    End Sub

    ''' <summary>
    ''' Lists the custom routines of the selected table for export.
    ''' </summary>
    Public Sub ListExport()
        On Error Resume Next
        IsImport = False
        LstImport.Items.Clear()
        For Each Item As ListItem In LstRout.Items
            If Item.ListItemID > 0 Then LstImport.Items.Add(New ListItem(Item.ListItemID, "", Item.ListItemNme))
        Next
        LstImport.SelectAll()
    End Sub

    ''' <summary>
    ''' Adds the selected routines of the file under new ModIDs after the highest one, as
    ''' GetCustomerData numbers them. A routine of the other board, or one whose name is taken, is
    ''' left out.
    ''' </summary>
    Private Sub ImportRoutines()
        Dim Ds As New DataSet
        Dim Ad As OleDbDataAdapter
        Dim Cmd As OleDbCommandBuilder
        Dim NewRow As DataRow
        Dim Fields() As String
        Dim ModID, Count As Integer
        Dim Taken As Boolean
        On Error GoTo CleanUp
        Ad = New OleDbDataAdapter(GetQuery(SelTable() & "Cust") & "ORDER BY ModID ASC;", Connection)
        Ad.Fill(Ds, "Mods")
        Cmd = New OleDbCommandBuilder(Ad)
        Cmd.QuotePrefix = "["
        Cmd.QuoteSuffix = "]"
        If Ds.Tables("Mods").Rows.Count > 0 Then ModID = CInt(Ds.Tables("Mods").Rows(Ds.Tables("Mods").Rows.Count - 1).Item(0))
        For Each Item As ListItem In LstImport.SelectedItems
            Fields = Split(Item.ListItemTag, vbTab)
            If (Mid(Fields(3), 5, 1) = "H") <> (OptSelectHex.IsChecked = True) Then Continue For
            Taken = False
            For Each Row As DataRow In Ds.Tables("Mods").Rows
                If Row(2).ToString = Fields(0) Then Taken = True
            Next
            If Taken Then Continue For
            ModID += 1
            NewRow = Ds.Tables("Mods").NewRow
            NewRow(0) = ModID
            NewRow(1) = Fields(3)
            NewRow(2) = Fields(0)
            NewRow(3) = CInt(Fields(1))
            NewRow(4) = CInt(Fields(2))
            Ds.Tables("Mods").Rows.Add(NewRow)
            Count += 1
        Next
        Ad.Update(Ds, "Mods")
        UpdateSelection()
        Msg = Count & " of " & LstImport.SelectedItems.Count & " routines imported."
        Main.CallMessage(1, 2, 2, "Import Routines", "")
        Exit Sub
CleanUp:
        Msg = "Error importing routines. Please check result."
        Main.CallMessage(3, 2, 2, "Import Routines", "")
    End Sub

    Private Sub ExportRoutines()
        Dim Ds As New DataSet
        Dim Ad As OleDbDataAdapter
        Dim Txt As String
        On Error Resume Next
        If LstImport.SelectedItems.Count = 0 Then Exit Sub
        Ad = New OleDbDataAdapter(GetQuery(SelTable() & "Cust") & "ORDER BY ModID ASC;", Connection)
        Ad.Fill(Ds, "Mods")
        Txt = "DORBEVIO ROUTINES FILE/" & Version & "/" & UserName & "/" & Format(Today, "MM/dd/yyyy")
        For Each Row As DataRow In Ds.Tables("Mods").Rows
            For Each Item As ListItem In LstImport.SelectedItems
                If Item.ListItemID = CInt(Row(0)) Then Txt &= vbCrLf & Row(2).ToString & vbTab & Val(Row(3).ToString) & vbTab & Val(Row(4).ToString) & vbTab & Row(1).ToString
            Next
        Next
        If SaveFile("drf", "Routines", "Routines " & Trim(UserName), Txt, False) Then GrdImport.Visibility = Visibility.Hidden
    End Sub

    Private Sub BtClicked(ByVal sender As Object, ByVal e As RoutedEventArgs)
        On Error Resume Next
        Select Case Mid(CType(sender, Button).Name, 3)
            Case "RoutSave"
                SavePreview()
            Case "RoutShow"
                If CrtRoutID = 0 Or Exec > 0 Or Not Main.ReadyToQuit() Then Exit Sub
                ShowInMain(CrtRoutID, False)
            Case "RoutAppend", "RoutInsert"
                ' The replay runs from the main window's WaitTimer, after this click has returned.
                If Exec > 0 Or LstRoutPreview.Items.Count < 4 Then Main.VBeep(5) : Exit Sub
                If Mid(CType(sender, Button).Name, 7) = "Append" Then Waiter = "AppendRoutine" Else Waiter = "InsertRoutine"
                WaitTimer.Start()
            Case "RoutSpk"
                ' Admin: runs the previewed routine in the main window, whose flow checks write
                ' to Txt10 while this button shows.
                If CrtRoutID = 0 Or Exec > 0 Or Not Main.ReadyToQuit() Then Exit Sub
                ShowInMain(CrtRoutID, False)
                Main.RoutRun()
            Case "Browse"
                ListImport()
            Case "Import"
                If IsImport Then ImportRoutines() Else ExportRoutines()
            Case "ImportClose"
                GrdImport.Visibility = Visibility.Hidden
        End Select
    End Sub

End Class
