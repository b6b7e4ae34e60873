' Drives two panels of the main window: an Auto My Forms panel and a Roll editor. Checking
' AutoMyForms loads each *.cfl file in the Archive folder into ComAutoMyForms, and selecting one
' expands its flag string into a sorted form list; ComAutoMyCalls filters the Calls table by a
' flag string the same way. The Roll editor steps through the Moves table one act at a time
' through RollSet, keeping its place in the shared LastRoll and LastRollActs fields. RollPlay
' stages each move on the form, and RollData reads and rewrites the X-separated roll entries
' stored in a move's Roll column.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Data.OleDb

Partial Public Class MainWindow
    Inherits Window

#Region "Auto My Forms"

    ''' <summary>
    ''' Fills AutoMyList with the calls flagged in the selected item's tag; IsLoad suppresses this
    ''' while the combo is being repopulated.
    ''' </summary>
    Private Sub ComAutoMyCalls_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ComAutoMyCalls.SelectionChanged
        If IsLoad Then Return

        ' The tag is a flag string indexed from 1 by CallID: with "0101", calls 2 and 4 are
        ' listed.
        Dim Chk As String = CType(ComAutoMyCalls.Items(ComAutoMyCalls.SelectedIndex), ListItem).ListItemTag.ToString

        Dim CallNo As Integer

        Dim adapter As OleDbDataAdapter

        Dim CallsDs As DataSet

        Dim x As Integer, Sql As String

        CallsDs = New DataSet

        On Error Resume Next

        Sql = "SELECT CallID, Index, Name FROM Calls WHERE CGroup < 5 AND Index > 0 AND NOT Hex=2 ORDER BY Index ASC;"
        adapter = New OleDbDataAdapter(Sql, Connection)
        adapter.Fill(CallsDs, "Calls")

        AutoMyList.Items.Clear()

        For x = 0 To CallsDs.Tables("Calls").Rows.Count - 1
            CallNo = CallsDs.Tables("Calls").Rows(x)(0)
            ' A CallID beyond the tag's length gives an empty Mid, so that call is left out.
            If Mid(Chk, CallNo, 1) = "1" Then AutoMyList.Items.Add(New ListItem(CallNo, "", CallsDs.Tables("Calls").Rows(x)(2).ToString))
        Next

    End Sub

    Private Sub AutoMyForms_Checked(sender As Object, e As RoutedEventArgs) Handles AutoMyForms.Checked

        On Error Resume Next
        GrdPref.Visibility = Windows.Visibility.Hidden
        GrdMyCallsList.Visibility = Windows.Visibility.Hidden
        GrdMyFormsList.Visibility = Windows.Visibility.Visible

        Dim Path As String, ListName As String, ListFile As String

        Dim i As Integer

        Dim MyFormList As New List(Of String)

        Path = crtdir & "Archive"

        ListName = "" : ListFile = ""

        ' Holding IsLoad true keeps ComAutoMyForms_SelectionChanged from firing while items are
        ' cleared and added.
        IsLoad = True

        ComAutoMyForms.Items.Clear()

        If My.Computer.FileSystem.DirectoryExists(Path) Then

            For Each File As String In (My.Computer.FileSystem.GetFiles(Path, FileIO.SearchOption.SearchTopLevelOnly, "*.cfl"))

                ListFile = BaseFile.ReadBaseFile(File)

                ' Strips the folder and separator, then the four-character extension:
                ' "...\Archive\Basic.cfl" becomes "Basic".
                ListName = Mid(File, Len(Path) + 2)
                ListName = Mid(ListName, 1, Len(ListName) - 4)
                ' Name and file contents travel as one string, with the name padded to 30
                ' characters so the contents can be split back out at position 31.
                ListName = ListName.PadRight(30)
                MyFormList.Add(ListName & ListFile)

            Next

        End If

        Select Case MyFormList.Count

            Case 0

                ' The placeholder is added but not selected, so no form list is built.
                ComAutoMyForms.Items.Add(New ListItem(0, "", "No MyForms List found"))

            Case Else

                For i = 0 To MyFormList.Count - 1

                    ListName = Trim(Mid(MyFormList(i), 1, 30))
                    ' The contents after position 30 become the item's tag, read back as the form
                    ' flag string on selection.
                    ComAutoMyForms.Items.Add(New ListItem(0, Mid(MyFormList(i), 31), ListName))

                Next

                ' IsLoad is released before selecting the first item so that the selection handler
                ' runs and fills AutoMyFormsList.
                IsLoad = False

                ComAutoMyForms.SelectedIndex = 0

        End Select

        IsLoad = False

    End Sub

    ''' <summary>
    ''' A "1" at position i of the selected archive's flag string includes form number i.
    ''' </summary>
    Private Sub ComAutoMyForms_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ComAutoMyForms.SelectionChanged

        If IsLoad Then Return

        Dim i As Integer, FormData As String, FormCodes As String = ""
        Dim FormName As String = ""
        Dim FormNo As Integer, FormSeq As Integer

        Dim AutoFormList As New List(Of String)

        FormData = (CType(ComAutoMyForms.Items(ComAutoMyForms.SelectedIndex), ListItem).ListItemTag.ToString)

        On Error Resume Next

        AutoMyFormsList.Items.Clear()

        For i = 1 To FormData.Count
            If Mid(FormData, i, 1) = "1" Then
                FormNo = i
                FormName = GetFormName(FormNo, False)
                ' GetFormName returns fixed-width text: two 20-character name parts, then the
                ' sequence number from position 41.
                FormSeq = CInt(Mid(FormName, 41))
                FormName = Trim(Mid(FormName, 1, 20)) & " " & Trim(Mid(FormName, 21, 20))
                ' Key is a 2-digit sequence, the current MsgCode as 3 digits, the 3-digit form
                ' number, then the name: sequence 3, MsgCode 0, form 12 gives "03000012" plus the
                ' name.
                AutoFormList.Add(Format(FormSeq, "00") & Format(MsgCode, "000") & Format(FormNo, "000") & FormName)
            End If
        Next

        ' Sorting the zero-padded keys orders forms by sequence, then MsgCode, then form number.
        AutoFormList.Sort()

        For i = 0 To AutoFormList.Count - 1
            ' Positions 6 to 8 give back the form number, and position 9 onward gives the name.
            AutoMyFormsList.Items.Add(New ListItem(Mid(AutoFormList(i), 6, 3), "", Mid(AutoFormList(i), 9)))
        Next

    End Sub

    Private Sub AutoMyForms_Unchecked(sender As Object, e As RoutedEventArgs) Handles AutoMyForms.Unchecked
        GrdPref.Visibility = Windows.Visibility.Hidden
        GrdMyFormsList.Visibility = Windows.Visibility.Hidden
        GrdMyCallsList.Visibility = Windows.Visibility.Hidden
    End Sub

    Private Sub MyFormsClose_Click(sender As Object, e As RoutedEventArgs) Handles MyFormsClose.Click
        GrdMyFormsList.Visibility = Windows.Visibility.Hidden
    End Sub

#End Region

#Region "Roll File"

    Private Sub BtRollNext_Click(sender As Object, e As RoutedEventArgs) Handles BtRollNext.Click
        On Error Resume Next
        RollSet()
    End Sub

    ''' <summary>
    ''' Switching TestOn on also advances the roll at once; switching it off only recolours the
    ''' button.
    ''' </summary>
    Private Sub BtRollStart_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles BtRollStart.Click

        On Error Resume Next

        Select Case TestOn
            Case False
                TestOn = True
                BtRollStart.Foreground = Windows.Media.Brushes.Green
                RollSet()
            Case True
                TestOn = False
                BtRollStart.Foreground = Windows.Media.Brushes.Red
        End Select

    End Sub

    ''' <summary>
    ''' Only lengths 0, 5 and 13 are accepted; any other length beeps and leaves the box unchanged.
    ''' </summary>
    Private Sub TxtRollCode_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles TxtRollCode.MouseDoubleClick

        On Error Resume Next

        Msg = "Edit XRollCode"
        Messenger.TxtMInput.MaxLength = 13
        CallMessage(1, 34, 6, "Roll Edit", TxtRollCode.Text)

        Select Case Len(Msg)
            Case 0, 5, 13
            Case Else
                VBeep(0)
                Exit Sub
        End Select

        TxtRollCode.Text = Msg
        ' The tag holds the MvID set by RollSet. An empty code only looks the entry up in
        ' RollData, so nothing is written.
        RollData(TxtRollCode.Tag.ToString, "", TxtRollCode.Text)

    End Sub

    ''' <summary>
    ''' Clearing LastRoll makes the next RollSet prompt for a starting move again.
    ''' </summary>
    Private Sub LbRollID_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles LbRollID.MouseDoubleClick

        On Error Resume Next
        TestOn = False : LastRoll = 0 : LastRollActs = ""
        LbRollID.Content = "0"

    End Sub

    Private Sub BtRollTest_Click(sender As Object, e As RoutedEventArgs) Handles BtRollTest.Click

        Dim MvID As Integer, RollCode As String

        On Error Resume Next

        MvID = TxtRollCode.Tag.ToString : RollCode = TxtRollCode.Text

        If MvID = 0 Then

            VBeep(0)
            Exit Sub

        End If

        Select Case Len(RollCode)

            Case 0

                ' An empty box gets "TEST" and nothing is played.
                TxtRollCode.Text = "TEST"
                Exit Sub

            ' Shorter codes lack the X and four-character act part that RollPlay extracts.
            Case Is < 13

                VBeep(0)
                Exit Sub

        End Select

        Call RollPlay(MvID, RollCode)

    End Sub

    Private Sub RollPlay(ByVal MvID As Integer, ByVal Acts As String)

        Dim FormSeq As Integer, CallIndex As Integer

        Dim SetCode As String = ""

        Dim FromPosition As Integer

        ' MvID packs CallIndex * 1000 + FormSeq, so 12034 gives call 12 and sequence 34; because
        ' CInt rounds, the split holds only while FormSeq is below 500.
        CallIndex = CInt(MvID / 1000)
        FormSeq = MvID - (CallIndex * 1000)

        On Error Resume Next

        ' A 13-character code starts with X, so its acts are characters 2 to 5; the full code is
        ' kept to restore the box at the end.
        If Len(Acts) = 13 Then
            SetCode = Acts
            Acts = Mid(Acts, 2, 4)
        End If

        ResetSquare()

        SquForm = FormSeq

        Call SelectForm(FormSeq)

        ' The first act digit minus one is the start position, with 0 raised to 1: "3" gives 2,
        ' while "1" and "2" both give 1.
        FromPosition = CInt(Mid(Acts, 1, 1)) - 1
        If FromPosition = 0 Then FromPosition = 1

        SetActsFromCode(Acts)

        FasrClick("R", FromPosition, True)

        ActCode = Acts

        ' Two stack entries are pushed, the packed move ID and then code 987, both under the
        ' call's full name.
        AddToStack(CallIndex * 1000 + FormSeq, CallArray(CallIndex).FullName)

        AddToStack(987, CallArray(CallIndex).FullName)

        ' SetCode is empty unless a full code was passed, so a play from RollSet leaves the box
        ' blank.
        TxtRollCode.Text = SetCode

    End Sub

    Private Sub BtRollSave_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles BtRollSave.Click

        On Error Resume Next
        RollData(TxtRollCode.Tag.ToString, "", TxtRollCode.Text)

        VBeep(4)

    End Sub

    Private Sub BtRollX_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles BtRollX.Click

        On Error Resume Next
        ' Saves only the X and the four-character act code as this act's entry, replacing any
        ' longer entry under that key.
        RollData(TxtRollCode.Tag.ToString, "", Mid(TxtRollCode.Text, 1, 5))
        VBeep(0)

    End Sub

    ''' <summary>
    ''' Plays the next act after the position in LastRoll and LastRollActs, then records the new
    ''' position; it runs only while the roll grid is visible.
    ''' </summary>
    Public Sub RollSet()

        If GrdRoll.Visibility <> Windows.Visibility.Visible Then Return

        If LastRoll = 0 Then

            Msg = "Starting Roll Editor" : Msg += vbNewLine & vbNewLine & "enter last move:"
            Messenger.TxtMInput.MaxLength = 6

            CallMessage(1, 35, 2, "RollSet", "0")

            ' A MsgCode of 1 ends without starting. An entered 0 starts from the first qualifying
            ' move.
            If MsgCode = 1 Then Exit Sub

            If Not IsNumeric(Msg) Then
                VBeep(0)
                Exit Sub
            End If

            LastRollActs = "" : LastRoll = Msg

        End If

        Dim i As Integer, FormData As String = "", FormCodes As String = ""
        Dim FormNo As Integer, FormSeq As Integer

        Dim Act As Integer
        Dim i1 As Integer
        Dim RollText As String = ""

        Dim MvID As Integer
        Dim RDD As New DataSet, RDS As String

        RDS = "SELECT * FROM Moves ORDER BY MvID ASC;"

        On Error GoTo L1

        TxtRollCode.Text = ""
        TxtRollCode.Tag = ""
        LbRollID.Content = ""

        Dim RCommand As New OleDbDataAdapter(RDS, Connection)
        RCommand.Fill(RDD, "Moves")

        For i = 0 To RDD.Tables("Moves").Rows.Count - 1
            MvID = RDD.Tables("Moves").Rows(i)(0)

            ' Moves above 999999, and moves whose sixth column is not true, are never rolled.
            If MvID > 999999 Then Continue For

            If CBool(RDD.Tables("Moves").Rows(i)(5)) <> True Then Continue For

            If LastRoll = 0 Then
            Else
                If MvID = LastRoll Then
                    If LastRollActs = "" Then
                        ' Resuming from a move with no acts recorded means that move is finished,
                        ' so the next qualifying row is taken instead.
                        LastRoll = 0
                        Continue For
                    Else
                    End If
                Else
                    ' Rows before the resume move are skipped; at that move, play continues from
                    ' the act after LastRollActs.
                    Continue For
                End If
            End If

            RollText = ""
            FormData = RDD.Tables("Moves").Rows(i)(3).ToString

            If IsNothing(RDD.Tables("Moves").Rows(i)(4)) = False Then
                If RDD.Tables("Moves").Rows(i)(4).ToString <> "" Then
                    RollText = RDD.Tables("Moves").Rows(i)(4).ToString
                    If RollText = "X" Then
                        ' A roll of "X" skips the whole move. Stepping i back makes the next pass
                        ' meet this row as LastRoll with no acts, which clears LastRoll and moves
                        ' on.
                        LastRollActs = "" : LastRoll = MvID : i = i - 1
                        Continue For
                    End If
                End If
            End If

            FormNo = RDD.Tables("Moves").Rows(i)(1)
            FormSeq = RDD.Tables("Moves").Rows(i)(2)

            ' Act codes are scanned from position 4, each an X followed by four characters: given
            ' X-A then X-B, one call plays A, the next plays B, and the next moves on to the
            ' following row.
            For Act = 4 To Len(FormData)

                If Mid(FormData, Act, 1) = "X" Then

                    FormCodes = Mid(FormData, Act + 1, 4)

                    If LastRollActs = "" Then
                    ElseIf LastRollActs = FormCodes Then
                        Dim NextFound As Boolean = False
                        For i1 = 1 To Len(FormData) - Act
                            Act = Act + 1
                            If Mid(FormData, Act, 1) = "X" Then
                                FormCodes = Mid(FormData, Act + 1, 4)
                                NextFound = True
                                Exit For
                            End If
                        Next
                        ' With no later act, Act is already past the end, so the loop finishes and
                        ' the row is left.
                        If Not NextFound Then Continue For
                    Else
                        Continue For
                    End If

                    Call RollPlay(MvID, FormCodes)

                    TxtRollCode.Text = ""
                    TxtRollCode.Tag = CStr(MvID)
                    LbRollID.Content = CStr(MvID)
                    ' The tag lets save and test find this move, and LastRoll/LastRollActs mark
                    ' where the next call resumes.
                    LastRoll = MvID : LastRollActs = FormCodes

                    Exit Sub

                End If

            Next

            ' After a row with nothing left to play, the next row is started from its first act.
            LastRoll = 0 : LastRollActs = ""

        Next

        Exit Sub
L1:
        ' Any error beeps and resumes after the failing statement, so one bad row does not stop
        ' the scan.
        VBeep(0) : Resume Next
    End Sub

    ''' <summary>
    ''' The Roll column is a run of entries, each starting with X and keyed by its first five
    ''' characters; a non-empty XCode switches this function from reading to saving.
    ''' </summary>
    Private Function RollData(ByVal MvID As Integer, ByVal XActs As String, ByVal XCode As String) As String

        Dim i As Integer, RollCode As String = "", Act As Integer
        Dim Rolls As New List(Of String)
        Dim RollChecked As Boolean = False
        Dim RDD As New DataSet

        Dim SaveMode As Integer

        Dim CodeError As String

        On Error GoTo L0

        If XCode <> "" Then
            SaveMode = 1 : XActs = Mid(XCode, 1, 5)
        End If

        Dim RDS As String = "SELECT MvID, Roll FROM Moves WHERE MvID=" & MvID & ";"

        Dim RCommand As New OleDbDataAdapter(RDS, Connection)
        RCommand.Fill(RDD, "Move")

        If RDD.Tables("Move").Rows.Count > 0 Then

            If IsNothing(RDD.Tables("Move").Rows(0)(1)) = False Then
                If RDD.Tables("Move").Rows(0)(1).ToString <> "" Then RollCode = RDD.Tables("Move").Rows(0)(1).ToString
            End If

        End If

        Select Case RollCode

            Case ""
                ' In read mode an empty roll returns "0" and a bare "X" returns "X"; in save mode
                ' both fall through with no entries, so the new code replaces them.
                If SaveMode = 0 Then Return "0"

            Case "X"
                If SaveMode = 0 Then Return "X"

            Case Else
                ' A trailing X lets every entry end at the next X: "X1234abcX5678" splits into
                ' "X1234abc" and "X5678", and any text before the first X is dropped.
                RollCode = RollCode & "X"

                For Act = 1 To Len(RollCode) - 1

                    If Mid(RollCode, Act, 1) = "X" Then

                        For i = Act + 1 To Len(RollCode)

                            If Mid(RollCode, i, 1) = "X" Then

                                Rolls.Add(Mid(RollCode, Act, i - Act))
                                Exit For

                            End If

                        Next

                    End If

                Next

        End Select

        For Act = 0 To Rolls.Count - 1

            ' Only the first matching entry counts: read mode returns it, and save mode overwrites
            ' it.
            If Mid(Rolls(Act), 1, 5) = XActs Then
                RollChecked = True
                If SaveMode = 0 Then
                    Return Rolls(Act)
                Else
                    Rolls(Act) = XCode
                    Exit For
                End If
            End If

        Next

        If RollChecked = False Then
            ' In read mode a missing key returns ""; in save mode the code is appended.
            If SaveMode = 0 Then Return ""
            Rolls.Add(XCode)
        End If

        RollCode = ""

        For i = 0 To Rolls.Count - 1

            RollCode = RollCode & Rolls(i)

        Next

        TxtRollCode.Text = XCode

        ' The builder derives the UPDATE from the single-table SELECT. If no row exists for MvID,
        ' Rows(0) fails and control jumps to L0, which beeps.
        Dim RUp As New OleDbCommandBuilder(RCommand)
        RDD.Tables("Move").Rows(0)(1) = RollCode : RCommand.Update(RDD, "Move")

        Sleep(300) : VBeep(4)

        Return ""

L0:
        VBeep(0) : Return CodeError

    End Function

#End Region

End Class
