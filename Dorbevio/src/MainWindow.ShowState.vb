Imports System.Data.OleDb
Imports SharpGL
Imports System.Speech.Synthesis
Imports System.Windows.Interop
Imports Microsoft.Win32
Imports System.Printing
Imports System.Windows.Xps
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Threading
Imports System.Math
Imports System.IO.Compression
Imports System.Windows.Media.Media3D
Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Mode 0 takes slot types from the selected arrangement tag, while modes 1 and 2 take them
    ''' from YBGSet. Modes 0 and 1 rebuild NSequ and mode 2 reuses the last one. Reset 1 or 3 runs
    ''' FasrClick first, and Reset 2 or 3 runs ActClick(0, 0).
    ''' </summary>
    Sub ShowState(ByVal Mode As Integer, ByVal Reset As Integer)
        Dim V As String
        Dim V1 As Integer
        Dim ChildType As Integer
        Dim ChildNum() As Integer = New Integer(8) {}
        Dim XStr As String
        Dim Index, Adj, Temp As Integer
        Dim LoadStr As String = ""
        Dim ReturnTo As String = ""
        Dim ChildArr() As Integer = New Integer(8) {}
        Dim V3 As String = ""
        Dim SqForm As Integer
        Dim cDataSet As New DataSet
        Dim Sql, ChildStr As String
        Dim FormCmd As OleDbDataAdapter
        ' With this handler plus Resume Next at L0, any failing statement (missing row, bad
        ' conversion) is skipped and the rest of the routine still runs.
        On Error GoTo L0
        SqForm = SquForm
        If IsLoad Then Exit Sub


        CLabGen7.Background = Brushes.LightYellow
        Sql = "SELECT * FROM Formations WHERE FormID = ?;"
        FormCmd = New OleDb.OleDbDataAdapter(Sql, Connection)
        FormCmd.SelectCommand.Parameters.AddWithValue("@FormID", SqForm)
        FormCmd.Fill(cDataSet, "Forms")

        CrtGroup = cDataSet.Tables("Forms").Rows(0).Item(29)
        V = cDataSet.Tables("Forms").Rows(0).Item(22).ToString()
        ' Column 22 holds one arrangement digit per character, so ArrC(1..6) gets characters 1 to
        ' 6.
        For V1 = 1 To 6
            ArrC(V1) = Mid(V, V1, 1)
        Next V1
        Immune = True
        If Reset = 1 Or Reset = 3 Then FasrClick("R", NormArr, True)
        Immune = False
        ZReset()
        ChildStr = cDataSet.Tables("Forms").Rows(0).Item(21).ToString()

        Select Case Mode
            Case 0 'Dancer Movement
                ' The tag is eight characters of 1 or 2, one per slot, so slot V1 gets the type at
                ' character V1.
                ReturnTo = GetArrTag(ArrC(SelArr))
                For V1 = 1 To 8
                    ChildArr(V1) = Mid(ReturnTo, V1, 1)
                Next V1
            Case 1, 2
                V3 = YBGSet(YRegLab.Content)
                ' A ChildStr of 0 or of any length other than five means V3 is copied character by
                ' character. Otherwise characters 2 to 5 of ChildStr name four slots.
                If CInt(ChildStr) = 0 Or Len(ChildStr) <> 5 Then
                    For V1 = 1 To 8
                        ChildArr(V1) = Mid(V3, V1, 1)
                    Next V1
                Else
                    If V3 <> "" Then
                        ' For each named slot, character V1 of V3 plus one becomes its type. The
                        ' slot four places on, wrapped into 1..8, gets character V1+4 plus one.
                        ' Example: a named slot of 7 pairs with 11-8 = 3.
                        For V1 = 1 To 4
                            Temp = Mid(ChildStr, V1 + 1, 1)
                            ChildArr(Temp) = CInt(Mid(V3, V1, 1)) + 1
                            Temp = Temp + 4
                            If Temp > 8 Then Temp = Temp - 8
                            ChildArr(Temp) = CInt(Mid(V3, V1 + 4, 1)) + 1
                        Next V1
                    End If
                End If

        End Select


        ' NSequ must hold eight digits before the numbering loop below, so in mode 2 it keeps the
        ' value left by an earlier call.
        Select Case Mode
            Case 0, 1
                NSequ = GetSequence()
            Case 2
        End Select
        Index = 0
        Adj = 0
        For V1 = 1 To 6
            NameLab(V1) = 0
        Next V1

        ' Type-1 slots take digits 1 to 4 of NSequ in slot order and type-2 slots take digits 5 to
        ' 8. The first two slots of each type get NameLab set to their type. Example: NSequ
        ' "41233214" with types 1,2,1,2,... gives numbers 4,3,1,2,...
        For V1 = 1 To 8

            ChildType = ChildArr(V1)
            Select Case ChildType
                Case 1
                    Index = Index + 1
                    ChildNum(V1) = Mid(NSequ, Index, 1)
                    If Index = 1 Or Index = 2 Then NameLab(V1) = 1
                Case 2
                    Adj = Adj + 1
                    ChildNum(V1) = Mid(NSequ, Adj + 4, 1)
                    If Adj = 1 Or Adj = 2 Then NameLab(V1) = 2

            End Select
        Next V1
        ' Columns 1 to 8 hold per-slot text: characters 1 to 4 are left, 5 to 8 are top and 9 to
        ' 10 are a facing from 0 to 31.
        For V1 = 1 To 8
            ExDancer(V1) = 0
            XStr = cDataSet.Tables("Forms").Rows(0).Item(V1).ToString
            Temp = Mid(XStr, 9, 2)
            ' Each Flipped step turns the square a quarter turn inside the 5000-unit area, less
            ' 600 for the dancer's size, and adds 8 to the facing mod 32. Example: left 1200, top
            ' 3000, facing 5 with Flipped 1 gives left 3000, top 3200, facing 13.
            Select Case Flipped
                Case 0
                    VLeft(V1) = Mid(XStr, 1, 4)
                    VTop(V1) = Mid(XStr, 5, 4)
                Case 1
                    VLeft(V1) = Mid(XStr, 5, 4)
                    VTop(V1) = 5000 - CInt(Mid(XStr, 1, 4)) - 600
                    Temp = Temp + 8
                    If Temp > 31 Then Temp = Temp - 32

                Case 2
                    VLeft(V1) = 5000 - CInt(Mid(XStr, 1, 4)) - 600
                    VTop(V1) = 5000 - CInt(Mid(XStr, 5, 4)) - 600
                    Temp = Temp + 16
                    If Temp > 31 Then Temp = Temp - 32
                Case 3
                    VLeft(V1) = 5000 - CInt(Mid(XStr, 5, 4)) - 600
                    VTop(V1) = Mid(XStr, 1, 4)
                    Temp = Temp + 24
                    If Temp > 31 Then Temp = Temp - 32

            End Select

            ' VTag packs type, number and facing into one value, so type 2, number 3 and facing 13
            ' gives 2313. ExDancer keeps type and number only (23), and frame 0 of ExFrames stores
            ' the starting position.
            VTag(V1) = ChildArr(V1) * 1000 + ChildNum(V1) * 100 + Temp
            ExDancer(V1) = ChildArr(V1) * 10 + ChildNum(V1)
            ExFrames(0, V1, 0) = VLeft(V1)
            ExFrames(0, V1, 1) = VTop(V1)
            ExFrames(0, V1, 2) = Temp
        Next V1


        GetActives(SqForm)
        GetPartner()
        SetFasrLabs("")

        If Reset = 2 Or Reset = 3 Then ActClick(0, 0)
        SetActMark(0)
        SyncALabs()

        FlowReset()
        ActCode = GetActCode(SqForm)

        DrawScroll.Value = 0
        DrawScroll.IsEnabled = False
        ' The routine list is cleared and given a header only outside MLoad, MRun and RMode 1, so
        ' a routine that is loading or running keeps its list.
        If Not MLoad And Not MRun And Not RMode = 1 Then
            RoutReset()
            If CPMode Then
                V3 = "2-COUPLE FORMATION"
            Else
                V3 = ComForms.SelectedItem.ToString & Space(1) & ComFGroups.SelectedItem.ToString

            End If
            LstRoutine.Items.Add(New ListItem(0, "", V3))
            If CPMode Then
                If SqForm = 2 Then V3 = "  HOME" Else V3 = "  " & GetFormData(SqForm, 41)
            Else
                ' In normal mode the second list entry takes its state from SetRoutine and its
                ' text from the relabelled row name that ReviseArr set.
                MState = SetRoutine(SqForm, 0)
                V3 = Space(3) & GetArrName(SelArr) & "  ARR."
            End If

            LstRoutine.Items.Add(New ListItem(0, MState, V3))
        End If
        ' When flow display is on, its labels and the four FlowOver counters are cleared so
        ' nothing from the previous formation stays on screen.
        If FlowOn > 0 Then
            FlowLab.Background = GetColor(0)
            FlowLab.Content = ""
            FlowLab1.Content = ""
            FlowLab2.Content = ""
            FlowLab3.Content = ""
            FlowLab4.Content = ""
            FlowCallLab1.Content = ""
            FlowCallLab2.Content = ""
            For V1 = 1 To 4
                FlowOver(V1) = 0
            Next
            FlowOverFlag.Visibility = Windows.Visibility.Hidden
        End If
        If Not MRun And Not RMode = 1 Then
            ShowCrams(False)
            Exec = 0
            OrientTolerance = False
            CStep = 0
            DrawSquare()
            ' In floor modes 2 and 3 the 3D view is refreshed through ViewTimer at 50 ms, but only
            ' while its window is visible.
            If FloorMode = 2 Or FloorMode = 3 Then
                If DDDWindow.Visibility = Windows.Visibility.Visible Then
                    ViewTimer.Interval = New TimeSpan(0, 0, 0, 0, 50)
                    ViewTimer.Start()
                End If
            End If

        End If


        Exit Sub
L0:
        Resume Next
    End Sub

    ''' <summary>
    ''' Returns the Asym flag of the row, or False when FormID is 0 or no row matches. With Full
    ''' False it only fills TempArrC and leaves the labels unchanged.
    ''' </summary>
    Function ReviseArr(ByVal FormID As Integer, ByVal Full As Boolean) As Boolean
        Dim Vi As Integer
        Dim LabCode() As String
        Dim LabDis() As String
        Dim LabHei() As Integer
        Dim V As String = ""
        Dim Asym As Boolean
        Dim C As Integer
        Dim G As Integer
        Dim FCmd As OleDbDataAdapter
        Dim cDataSet As New DataSet
        Dim Lab As Label
        Dim Sql As String
        Dim Arang As String = ""
        ReDim LabHei(6)
        ReDim LabCode(6)
        ReDim LabDis(6)
        On Error Resume Next
        If FormID = 0 Then Return False
        Sql = "SELECT FormID, ArrCode, Rev, Asym FROM Formations WHERE FormID = ?;"

        FCmd = New OleDb.OleDbDataAdapter(Sql, Connection)
        FCmd.SelectCommand.Parameters.AddWithValue("@FormID", FormID)
        FCmd.Fill(cDataSet, "Forms")

        If cDataSet.Tables("Forms").Rows.Count = 0 Then Return False
        V = cDataSet.Tables("Forms").Rows(0).Item(1).ToString()
        Arang = cDataSet.Tables("Forms").Rows(0).Item(2).ToString()
        If CInt(cDataSet.Tables("Forms").Rows(0).Item(3)) = 1 Then
            Asym = True
        End If


        ' Each entry pairs a grid row with a short code and a tooltip. The grid rows 2, 4, ..., 12
        ' decide which of LabArr1 to LabArr6 shows the slot.
        LabHei(1) = 2
        LabCode(1) = "NORMAL"
        LabDis(1) = "NORMAL ARRANGEMENT"
        LabHei(2) = 4
        LabCode(2) = "1/2 SASH"
        LabDis(2) = "BOTH CPLS. HALF SASHAYED"
        LabHei(3) = 6
        LabCode(3) = "ARKY 3"
        LabDis(3) = "CPL.#2  HALF SASHAYED"
        LabHei(4) = 8
        LabCode(4) = "ARKY 4"
        LabDis(4) = "CPL.#1 HALF SASHAYED"
        LabHei(5) = 10
        LabCode(5) = "ARKY 1"
        LabDis(5) = "CPL.#1 BOYS, CPL.#2 GIRLS"
        LabHei(6) = 12
        LabCode(6) = "ARKY 2"
        LabDis(6) = "CPL.#1 GIRLS, CPL.#2 BOYS"

        If Full Then NormArr = 1
        ' An empty or "0" Rev means no revision, so each arrangement maps to itself.
        If Arang = "" Or Arang = "0" Then Arang = V
        For Vi = 1 To 6
            C = Mid(V, Vi, 1)
            G = Mid(Arang, Vi, 1)
            ' Example: ArrCode "123456" and Rev "213456" move RowLabel1 to row 4 as "1/2 SASH" and
            ' put "1" in LabArr2. RowLabel2 then goes to row 2 and NormArr becomes 2.
            If Full Then
                ArrC(C) = G
                Lab = GrdFasr.FindName("RowLabel" & C)

                Grid.SetRow(Lab, LabHei(G))
                Lab.Content = LabCode(G)
                Lab.ToolTip = LabDis(G)
                Select Case LabHei(G)
                    Case 2
                        LabArr1.Content = CStr(C)
                    Case 4
                        LabArr2.Content = CStr(C)
                    Case 6
                        LabArr3.Content = CStr(C)
                    Case 8
                        LabArr4.Content = CStr(C)
                    Case 10
                        LabArr5.Content = CStr(C)
                    Case 12
                        LabArr6.Content = CStr(C)

                End Select

                ' NormArr records which arrangement currently carries the NORMAL code. It stays 1
                ' when no character of Rev is 1.
                If G = 1 Then NormArr = C
            Else
                TempArrC(C) = G

            End If
        Next Vi
        LabForm.Content = CStr(FormID)
        Return Asym

    End Function

    ''' <summary>
    ''' Returns a type pattern of 1s and 2s for eight slots. Index 0 is treated as 1, and any other
    ''' unknown index gives an empty string.
    ''' </summary>
    Function GetArrTag(ByVal Index As Integer) As String
        On Error Resume Next
        Select Case Index
            Case 0, 1
                Return "12121212"
            Case 2
                Return "21212121"
            Case 3
                Return "12211221"
            Case 4
                Return "21122112"
            Case 5
                Return "11221122"
            Case 6
                Return "22112211"
            Case Else
                Return ""
        End Select
    End Function
    ''' <summary>
    ''' Returns the text that ReviseArr last put on the row label, not a fixed name.
    ''' </summary>
    Function GetArrName(ByVal Index As Integer) As String
        On Error Resume Next
        Select Case Index
            Case 1
                Return RowLabel1.Content.ToString()
            Case 2
                Return RowLabel2.Content.ToString()
            Case 3
                Return RowLabel3.Content.ToString()
            Case 4
                Return RowLabel4.Content.ToString()
            Case 5
                Return RowLabel5.Content.ToString()
            Case 6
                Return RowLabel6.Content.ToString()
            Case Else
                Return ""
        End Select
    End Function
    ''' <summary>
    ''' Each four-digit block places digit 1 at position BPlace (or GPlace). A rotation of 1
    ''' continues upward to the right with wrap-around, and any other value continues downward.
    ''' </summary>
    Private Function GetSequence() As String
        Dim V1, V2 As Integer
        On Error Resume Next
        Select Case BPlace
            Case 1
                If RotB = 1 Then V1 = 1234 Else V1 = 1432
            Case 2
                If RotB = 1 Then V1 = 4123 Else V1 = 2143
            Case 3
                If RotB = 1 Then V1 = 3412 Else V1 = 3214
            Case 4
                If RotB = 1 Then V1 = 2341 Else V1 = 4321
        End Select
        Select Case GPlace
            Case 1
                If RotG = 1 Then V2 = 1234 Else V2 = 1432
            Case 2
                If RotG = 1 Then V2 = 4123 Else V2 = 2143
            Case 3
                If RotG = 1 Then V2 = 3412 Else V2 = 3214
            Case 4
                If RotG = 1 Then V2 = 2341 Else V2 = 4321
        End Select
        ' Example: BPlace 2 with RotB 1 gives 4123, and GPlace 3 with RotG 0 gives 3214, so the
        ' result is "41233214". An out-of-range place leaves its block as 0.
        Return V1 & V2

    End Function

End Class
