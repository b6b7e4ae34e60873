' Manages the "A" grid of selectable activity fields and the command-driven selection that goes
' with it. It loads field tags, group labels and colour states for a form from the HexForms and
' FormGroups tables. It maps a numeric command ID to field-click calls, and it turns the current
' selection into a four-digit activity code. The shared arrays HexACol, HexATag and NameLab carry
' state between these routines: colour code 2 marks a selected field, 1 an available one and 0 an
' empty one. After any change, HexSyncLabs repaints the labels, and HexGetActCode or HexCTGetCode
' must run to rebuild ActCode or CTCode.
Imports System.Data.OleDb
Imports File = System.IO.File
Imports Directory = System.IO.Directory
Imports Path = System.IO.Path
Imports System.Windows.Threading
Imports Microsoft.Win32
Imports System.Windows.Controls

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Applies command CmdID to the current HexMode and returns True when something was selected. A
    ''' first Select Case handles commands that are rejected or served directly for each mode.
    ''' Everything else falls through to a generic dispatch that calls HexCmdActClick on CallArray
    ''' entries, followed by the SyncCmd step that repaints and recomputes the codes.
    ''' </summary>
    Private Function HexSetActsFromCmd(ByVal CmdID As Integer) As Boolean
        ' Runtime errors in any helper are skipped rather than raised, so a failing click call
        ' leaves rtn unchanged, which is 0 unless set earlier.
        On Error Resume Next
        Dim rtn As Integer
        Dim CCnt As Integer
        'clear Alt/Xtra
        If CmdID = 0 Then Return False
        ' Command 1195 is the only one that turns HexArkySet on; every other non-zero command
        ' clears it at the next step.
        If CmdID = 1195 Then
            HexArkySet(False)
            HexArkySet(True)
            Return True
        End If
        HexArkySet(False)
        Select Case HexMode
            Case 0, 1
                Select Case CmdID
                    ' In modes 0 and 1, the two-digit grid commands 1111–1148 and 1192 are
                    ' refused; they can only reach the dispatch below in the higher modes.
                    Case 1111 To 1118, 1121 To 1128, 1131 To 1138, 1141 To 1148, 1192
                        'error
                        Return False
                    Case 1110, 1203
                        HexSetToAll()
                        HexActLabelClick(1, True)
                        Return True
                    Case 1100
                        HexActLabelClick(0, True)
                        Return True
                End Select
            Case Else
                Select Case CmdID
                    ' In modes above 1, only IDs below 1202 or equal to 1203, 1206, 1208 or 1210
                    ' go further. Any ID that no inner case handles drops through to the generic
                    ' dispatch after this block.
                    Case Is < 1202, 1203, 1206, 1208, 1210
                        Select Case HexMode
                            Case 2, 3
                                Select Case CmdID
                                    Case 1203
                                        HexSetToAll()
                                        ' Jumping to SyncCmd skips the HexCmdActClick dispatch, so
                                        ' the command only resets to all, repaints and rebuilds
                                        ' the code.
                                        GoTo SyncCmd
                                    Case 1100
                                        HexSetToAll()
                                        HexCActLabelClick(16, True)
                                        Return True
                                    Case 1201
                                        HexSetToAll()
                                        HexSActLabelClick(1, True)
                                        Return True
                                    Case 1298
                                        HexSetToAll()
                                        HexSActLabelClick(2, True)
                                        Return True
                                End Select
                            Case 4
                                Select Case CmdID
                                    Case 1208
                                        HexSetToAll()
                                        GoTo SyncCmd
                                    Case 1100
                                        HexSetToAll()
                                        HexZActClick(0, True)
                                        Return True
                                    Case 1201
                                        HexSetToAll()
                                        HexSActLabelClick(6, True)
                                        Return True
                                End Select
                            Case 5
                                Select Case CmdID
                                    Case 1201
                                        HexSetToAll()
                                        GoTo SyncCmd
                                    Case 1100
                                        HexSetToAll()
                                        HexZActClick(0, True)
                                        Return True
                                    Case 1208
                                        HexSetToAll()
                                        HexSActLabelClick(3, True)
                                        Return True
                                End Select
                        End Select
                    Case Else
                        'error
                        Return False
                End Select
        End Select
        ' Generic dispatch. rtn keeps its initial 0 for any ID not listed here, which makes the
        ' function return False below.
        Select Case CmdID
            Case 1101, 1102, 1110, 1120, 1130, 1140, 1150, 1160, 1192, 1201, 1202, 1203, 1204, 1205, 1206, 1207, 1208, 1209, 1210, 1211, 1212, 1213, 1214, 1215, 1216, 1217
                'mode zero or all field
                If HexMode > 1 And CmdID = 1100 Then
                    HexSetToAll()
                    rtn = 1
                Else
                    HexSetToAll()
                    ' Resets the grid to all first, then commits the command's own call with
                    ' argument 2.
                    rtn = HexCmdActClick(CallArray(CmdID).FullName, 2)
                End If
            Case 1191, 1193, 1194
                ' Two-step call: argument 1 acts as a pre-check, and the committing call with
                ' argument 2 runs only when the first result is positive.
                rtn = HexCmdActClick(CallArray(CmdID).FullName, 1)
                If rtn > 0 Then
                    rtn = HexCmdActClick(CallArray(CmdID).FullName, 2)
                End If
            Case 1105, 1106, 1107, 1108
                ' Only a result of exactly 1 from the argument-0 call triggers the reset and
                ' commit. The second call's result is not stored, so rtn still reflects the first
                ' call.
                rtn = HexCmdActClick(CallArray(CmdID).FullName, 0)
                If rtn = 1 Then
                    HexSetToAll()
                    HexCmdActClick(CallArray(CmdID).FullName, 2)
                End If
            Case 1218, 1219, 1220, 1221
                ' These four commands need a non-zero first digit in ActCode; otherwise they are
                ' refused before any click call.
                If Mid(ActCode, 1, 1) = "0" Then Return False
                rtn = HexCmdActClick(CallArray(CmdID).FullName, 2)
            Case 1111, 1112, 1113, 1114, 1115, 1116, 1117, 1118, 1121, 1122, 1123, 1124, 1125, 1126, 1127, 1128, 1131, 1132, 1133, 1134, 1135, 1136, 1137, 1138, 1141, 1142, 1143, 1144, 1145, 1146, 1147, 1148
                HexSetToAll()
                ' The decimal digits of CmdID split it into two calls. For example, 1123 first
                ' calls entry 1123 − 3 = 1120 (the row). If that succeeds, it calls 1123 − 2×10 =
                ' 1103 (the column).
                CCnt = CmdID - CInt(Mid(CmdID, 4, 1))
                rtn = HexCmdActClick(CallArray(CCnt).FullName, 2)
                If rtn > 0 Then
                    CCnt = CmdID - (CInt(Mid(CmdID, 3, 1)) * 10)
                    rtn = HexCmdActClick(CallArray(CCnt).FullName, 2)
                End If
        End Select
        ' A zero rtn means no click call reported a selection, so labels and codes are left
        ' untouched.
        If rtn = 0 Then
            'nothing selected
            Return False
        End If
' Shared finish for successful commands and for the GoTo jumps above: repaint every label group,
' then rebuild the code for the mode.
SyncCmd:
        HexSyncLabs("")
        'set actscode after cmd
        Select Case HexMode
            Case 0, 1
                'active act code
                ActCode = HexGetActCode()
                For i = 0 To 12
                    ShellAct(i) = False
                Next
                HexCTOutline(False)
                HexSetActMark()
                ListCalls(0)
                CheckOuts(HexForm)
            Case Else
                'ct code
                CTCode = HexCTGetCode()
                HexCTSetActMark()
                ListCalls(0)
        End Select
        Return True
    End Function
    ''' <summary>
    ''' Repaints label backgrounds from their colour-code arrays. grd picks one group ("A", "C", "Z"
    ''' or "S"), and an empty string repaints all four.
    ''' </summary>
    Private Sub HexSyncLabs(ByVal grd As String)
        On Error GoTo SyncEnd
        ' While MRun is set, no repaint happens at all.
        If MRun Then Exit Sub
        If grd = "" Or grd = "A" Then
            'release
            HexALab0.Background = GetColor(HexACol(0))
            HexALab1.Background = GetColor(HexACol(1))
            HexALab2.Background = GetColor(HexACol(2))
            HexALab3.Background = GetColor(HexACol(3))
            HexALab4.Background = GetColor(HexACol(4))
            HexALab5.Background = GetColor(HexACol(5))
            HexALab6.Background = GetColor(HexACol(6))
            HexALab7.Background = GetColor(HexACol(7))
            HexALab8.Background = GetColor(HexACol(8))
            HexALab9.Background = GetColor(HexACol(9))
            HexALab10.Background = GetColor(HexACol(10))
            HexALab11.Background = GetColor(HexACol(11))
            HexALab12.Background = GetColor(HexACol(12))
            HexALab13.Background = GetColor(HexACol(13))
            HexALab14.Background = GetColor(HexACol(14))
            HexALab15.Background = GetColor(HexACol(15))
            HexALab20.Background = GetColor(HexACol(20))
        End If
        If grd = "" Or grd = "C" Then
            'release
            HexCLab0.Background = GetColor(HexCCol(0))
            HexCLab1.Background = GetColor(HexCCol(1))
            HexCLab2.Background = GetColor(HexCCol(2))
            HexCLab3.Background = GetColor(HexCCol(3))
            HexCLab4.Background = GetColor(HexCCol(4))
            HexCLab5.Background = GetColor(HexCCol(5))
            HexCLab6.Background = GetColor(HexCCol(6))
            HexCLab7.Background = GetColor(HexCCol(7))
            HexCLab8.Background = GetColor(HexCCol(8))
            HexCLab9.Background = GetColor(HexCCol(9))
            HexCLab10.Background = GetColor(HexCCol(10))
            HexCLab11.Background = GetColor(HexCCol(11))
            HexCLab12.Background = GetColor(HexCCol(12))
            HexCLab13.Background = GetColor(HexCCol(13))
            HexCLab14.Background = GetColor(HexCCol(14))
            HexCLab15.Background = GetColor(HexCCol(15))
            HexCLab16.Background = GetColor(HexCCol(16))
            HexCLab17.Background = GetColor(HexCCol(17))
            HexCLab20.Background = GetColor(HexCCol(20))
        End If
        If grd = "" Or grd = "Z" Then
            'release
            HexZLab0.Background = GetColor(HexZCol(0))
            HexZLab2.Background = GetColor(HexZCol(2))
            HexZLab3.Background = GetColor(HexZCol(3))
            HexZLab4.Background = GetColor(HexZCol(4))
            HexZLab5.Background = GetColor(HexZCol(5))
            HexZLab6.Background = GetColor(HexZCol(6))
            HexZLab7.Background = GetColor(HexZCol(7))
            HexZLab8.Background = GetColor(HexZCol(8))
            HexZLab9.Background = GetColor(HexZCol(9))
            HexZLab10.Background = GetColor(HexZCol(10))
            HexZLab11.Background = GetColor(HexZCol(11))
            HexZLab12.Background = GetColor(HexZCol(12))
            HexZLab13.Background = GetColor(HexZCol(13))
            HexZLab14.Background = GetColor(HexZCol(14))
            HexZLab15.Background = GetColor(HexZCol(15))
            HexZLab20.Background = GetColor(HexZCol(20))
        End If
        If grd = "" Or grd = "S" Then
            'release
            HexSLab1.Background = GetColor(HexSCol(1))
            HexSLab2.Background = GetColor(HexSCol(2))
            HexSLab3.Background = GetColor(HexSCol(3))
            HexSLab4.Background = GetColor(HexSCol(4))
            HexSLab5.Background = GetColor(HexSCol(5))
            HexSLab6.Background = GetColor(HexSCol(6))
            HexSLab7.Background = GetColor(HexSCol(7))
        End If
        Exit Sub
' Any failed assignment, such as a missing label or an out-of-range colour, is skipped so the
' remaining labels still repaint.
SyncEnd:
        Resume Next
    End Sub
    ''' <summary>
    ''' Loads one form's field data into the A grid. It reads the form's HexForms row and its
    ''' FormGroups row, then fills the label captions, the HexATag tags and the HexACol states.
    ''' NameLab(7–9) is filled from a packed column. Existing selections (colour 2) survive when
    ''' their field still has data.
    ''' </summary>
    Private Sub HexGetActives(ByVal FormID As Integer)
        On Error GoTo ErExit
        Dim AStr As String = ""
        Dim dscAct As New DataSet
        Dim dscAGrp As New DataSet
        Dim GFlag As Integer
        Dim strLab As Label
        Dim query As String = ""
        'get active groups from hexforms
        query = "SELECT * FROM HexForms WHERE FormID = " & FormID & ";"
        Dim dadForms As New OleDbDataAdapter(query, Connection)
        dadForms.Fill(dscAct, "Forms")
        ' Column 32 of the form row holds the FormGroups key. If no row exists, the error handler
        ' resumes and the lookups that follow work on empty data.
        GFlag = dscAct.Tables("Forms").Rows(0).Item(32)
        'get values from formgroups for selected GFlag
        query = "SELECT * FROM FormGroups WHERE FGroup = " & GFlag & ";"
        Dim dadGroups As New OleDbDataAdapter(query, Connection)
        dadGroups.Fill(dscAGrp, "Group")
        'set group names
        For row = 1 To 8
            strLab = GrdHexActives.FindName("HexALab" & row)
            AStr = dscAGrp.Tables("Group").Rows(0).Item(row + 2).ToString()
            strLab.Content = HexGetGroupLab(AStr, FormID)
        Next
        'get actives from formsrgroups
        HexATag(0) = "123456"
        For i = 1 To 12
            HexATag(i) = ""
        Next
        'clear values
        HexACol(0) = 2
        'read values
        For NCnt = 13 To 22
            If IsNothing(dscAct.Tables("Forms").Rows(0).Item(NCnt)) Then
                HexACol(NCnt - 12) = 0
            Else
                AStr = dscAct.Tables("Forms").Rows(0).Item(NCnt).ToString
                If AStr = "" Then
                    HexACol(NCnt - 12) = 0
                Else
                    HexATag(NCnt - 12) = AStr
                    If HexACol(NCnt - 12) <> 2 Then
                        HexACol(NCnt - 12) = 1
                    Else
                        HexACol(0) = 1
                    End If
                End If
            End If
        Next
        ' Field 0 also loses its selection if group field 11 or 12 is selected, so it stays at 2
        ' only when nothing else is.
        For i = 11 To 12
            If HexACol(i) = 2 Then HexACol(0) = 1
        Next
        NameLab(7) = 0
        NameLab(8) = 0
        NameLab(9) = 0
        If Not IsNothing(dscAct.Tables("Forms").Rows(0).Item(23)) Then
            AStr = dscAct.Tables("Forms").Rows(0).Item(23).ToString
            ' Only a value of exactly 12 characters is used. It is cut into three 4-character
            ' parts, and each part prefixed with "1" goes to NameLab(7), (8) and (9).
            If Len(AStr) = 12 Then
                NameLab(7) = "1" & Mid(AStr, 1, 4)
                NameLab(8) = "1" & Mid(AStr, 5, 4)
                NameLab(9) = "1" & Mid(AStr, 9, 4)
            End If
        End If
        ' Field 13 stays selected only while every selected field among 1–10 has a tag of exactly
        ' two characters.
        If HexACol(13) = 2 Then
            For ACnt = 1 To 10
                If HexACol(ACnt) = 2 Then
                    If Len(HexATag(ACnt)) <> 2 Then
                        HexACol(13) = 1
                        Exit For
                    End If
                End If
            Next
        End If
        ' Builds group tags from NameLab(1–6). Each index g whose value is 1 is appended to
        ' HexATag(11), and each whose value is 2 to HexATag(12); for example, values 1,2,1,0,0,2
        ' give "13" and "26".
        For g = 1 To 6
            Select Case NameLab(g)
                Case 1
                    HexATag(11) = HexATag(11) & g
                Case 2
                    HexATag(12) = HexATag(12) & g
            End Select
        Next
        HexSyncLabs("")
        Exit Sub
ErExit:
        Resume Next
    End Sub
    ''' <summary>
    ''' Returns a label caption with per-form overrides. "OUT8" shows as "OUTF" on form 306. On
    ''' forms 317 and 318, "VCT" shows as "CT4" and "VEND" is blanked. Any other name passes through
    ''' unchanged.
    ''' </summary>
    Private Function HexGetGroupLab(ByVal nme As String, ByVal id As Integer) As String
        On Error GoTo ErExit
        Select Case nme
            Case "OUT8"
                Select Case id
                    Case 306
                        Return "OUTF"
                End Select
            Case "VCT"
                Select Case id
                    Case 317, 318
                        Return "CT4"
                End Select
            Case "VEND"
                Select Case id
                    Case 317, 318
                        Return ""
                End Select
        End Select
        Return nme
ErExit:
        Resume Next
    End Function
    ''' <summary>
    ''' Encodes the A-grid selection as a number. The thousands digit is SelArr + 1, the hundreds
    ''' digit is the first selected field 0–6, or a matching alternate field. The tens digit comes
    ''' from fields 7–12, 15 or 20, and the units from fields 13–14. The same pass builds the
    ''' CrtActName text and shows the number in LbCrams.
    ''' </summary>
    Public Function HexGetActCode() As String
        On Error GoTo ErExit
        Dim ANum As Integer
        Dim rtnd As String = ""
        Dim TC(6) As String
        Dim sortedList = New List(Of String)
        Dim SCnt As Integer
        Dim Scan As Integer
        Dim Adj As Integer
        Dim V As Boolean
        'Alt field compress
        CrtActName = ""
        AltActs = 0
        For i = 0 To 6
            TC(i) = ""
        Next
        ANum = (SelArr + 1) * 1000
        ' Scan is the first selected field among 0–6. If none is selected it stays 0.
        For SCnt = 0 To 6
            If HexACol(SCnt) = 2 Then
                Scan = SCnt
                Exit For
            End If
        Next SCnt
        ' V set means group fields 11 and 12 are forced back to unselected further down; this
        ' happens when SelArr is 0 or the scanned field's tag is shorter than two characters.
        If ANum = 1000 Then
            V = True
        Else
            If Len(HexATag(Scan)) < 2 Then
                V = True
            Else
                ' Group compression: with only field 0 scanned and a group selected, rtnd collects
                ' the NameLab indexes 1–6 that belong to that group. It therefore equals the
                ' group's tag built in HexGetActives.
                If Not (HexACol(11) = 1 And HexACol(12) = 1) And Scan = 0 Then
                    For AC = 1 To 6
                        For GCnt = 11 To 12
                            If HexACol(GCnt) = 2 Then
                                If NameLab(AC) = GCnt - 10 Then
                                    rtnd = rtnd & AC
                                End If
                            End If
                        Next
                    Next AC
                    If rtnd <> "" Then
                        ' Fields 2–6 have their tag characters sorted and compared with rtnd. For
                        ' example, tag "312" sorts to "123" and matches rtnd "123", so AltActs
                        ' becomes that field and the group becomes the hundreds digit. Adj records
                        ' which group caption to show.
                        For SCnt = 2 To 6
                            If HexACol(SCnt) <> 0 Then
                                sortedList.Clear()
                                For ChrPos = 1 To Len(HexATag(SCnt))
                                    sortedList.Add((Mid(HexATag(SCnt), ChrPos, 1)))
                                Next
                                sortedList.Sort()
                                For ChrPos = 0 To sortedList.Count - 1
                                    TC(SCnt) = TC(SCnt) & sortedList(ChrPos)
                                Next
                            End If
                            If TC(SCnt) = rtnd Then
                                AltActs = SCnt
                                If HexACol(11) = 2 Then Adj = 5
                                If HexACol(12) = 2 Then Adj = 6
                                Exit For
                            End If
                        Next SCnt
                    End If
                End If
            End If
        End If
        ' AltActs 0 means no compression: digits are added from each field group in turn. For
        ' example, SelArr 1 with fields 2, 8 and 13 selected gives 2000 + 200 + 20 + 1 = 2221.
        Select Case AltActs
            Case 0
                If Scan > 0 Then
                    ANum = ANum + (Scan * 100)
                    CrtActName = CrtActName & HexGetActName("A", Scan) & " "
                End If
                If V = True Then
                    HexACol(11) = 1
                    HexACol(12) = 1
                End If
                ' Only the first selected field among 7–12 contributes a tens value, using the
                ' fixed map 7→10, 8→20, 11→50, 12→60, 9→70, 10→80.
                For AC = 7 To 12
                    If HexACol(AC) = 2 Then
                        Select Case AC
                            Case 7
                                ANum = ANum + 10
                            Case 8
                                ANum = ANum + 20
                            Case 11
                                ANum = ANum + 50
                            Case 12
                                ANum = ANum + 60
                            Case 9
                                ANum = ANum + 70
                            Case 10
                                ANum = ANum + 80
                        End Select
                        CrtActName = CrtActName & HexGetActName("A", AC) & " "
                        Exit For
                    End If
                Next
                For AC = 13 To 14
                    If HexACol(AC) = 2 Then
                        ANum = ANum + (AC - 12)
                        CrtActName = CrtActName & HexGetActName("A", AC) & " "
                        Exit For
                    End If
                Next
                ' Fields 15 and 20 add 30 and 40 independently of the loop above, so their values
                ' sum with any tens value already added.
                If HexACol(15) = 2 Then
                    ANum = ANum + 30
                    CrtActName = CrtActName & HexGetActName("A", 15) & " "
                End If
                If HexACol(20) = 2 Then
                    ANum = ANum + 40
                    CrtActName = CrtActName & HexGetActName("A", 20) & " "
                End If
            ' A compressed selection adds AltActs × 100, and field 13 adds 1. The caption comes
            ' from the matched field, or from the group label when Adj is 5 or 6.
            Case Is > 0
                Select Case Adj
                    Case 0
                        CrtActName = CrtActName & HexGetActName("A", AltActs) & " "
                    Case 5
                        CrtActName = CrtActName & HexGetActName("A", 11) & " "
                    Case 6
                        CrtActName = CrtActName & HexGetActName("A", 12) & " "
                End Select
                ANum = ANum + (AltActs * 100)
                If HexACol(13) = 2 Then
                    ANum = ANum + 1
                    CrtActName = CrtActName & HexGetActName("A", 13) & " "
                End If
        End Select
        ' An empty name means nothing but field 0 contributed, so the caption falls back to "ALL
        ' ".
        If CrtActName = "" Then CrtActName = "ALL "
        LbCrams.Content = CStr(ANum)
        Return ANum
ErExit:
        Resume Next
    End Function
    ''' <summary>
    ''' Returns the caption of label Hex{prefix}Lab{id} in GrdMain. Errors are skipped, so a missing
    ''' label leaves the result empty instead of raising.
    ''' </summary>
    Public Function HexGetActName(ByVal prefix As String, ByVal id As Integer) As String
        On Error Resume Next
        Dim strLab As Label
        strLab = GrdMain.FindName("Hex" & prefix & "Lab" & id)
        Return strLab.Content.ToString
    End Function
    ''' <summary>
    ''' Builds a space-separated list of field names for a 16-character flag string AStr. Positions
    ''' 2–9 (i = 1–8) flagged "1" or "3" take their name from the matching FormGroups column. Every
    ''' other flagged position is named by HexGetFasrName.
    ''' </summary>
    Public Function HexGetActNameFromFGroup(ByVal id As Integer, ByVal AStr As String) As String
        On Error GoTo ErExit
        Dim rtn As String = ""
        Dim dscAGrp As New DataSet
        Dim i As Integer
        Dim query As String = "SELECT * FROM FormGroups WHERE FGroup = " & id & ";"
        Dim dadGroups As New OleDbDataAdapter(query, Connection)
        dadGroups.Fill(dscAGrp, "FGroup")
        For i = 0 To 15
            Select Case Mid(AStr, i + 1, 1)
                Case "1", "3"
                    If i > 0 And i < 9 Then
                        ' Column i + 2 repeats the mapping used in HexGetActives, so i = 1 reads
                        ' column 3, the caption source of HexALab1.
                        rtn = rtn & dscAGrp.Tables("FGroup").Rows(0).Item(i + 2).ToString & " "
                    Else
                        rtn = rtn & HexGetFasrName(i, "HexALab") & " "
                    End If
            End Select
        Next
        Return rtn
ErExit:
        Resume Next
    End Function
    ''' <summary>
    ''' Selects a single field from a compact code XNum and rewrites ActCode to match. Every
    ''' selected field is first demoted to 1, and the last three digits of ActCode are zeroed,
    ''' keeping the first digit. A zero XNum changes nothing.
    ''' </summary>
    Public Sub HexSetSmartActs(ByVal XNum As Integer)
        On Error Resume Next
        If XNum = 0 Then Exit Sub
        For i = 0 To 15
            If HexACol(i) = 2 Then HexACol(i) = 1
        Next
        If HexACol(20) = 2 Then HexACol(20) = 1
        ActCode = Mid(ActCode, 1, 1) & "000"
        AltActs = 0
        Dim ALoc As Integer
        Select Case XNum
            Case 1
                ALoc = 0
            ' Values 3–7 set the hundreds digit to XNum − 1 and select that field; for example, 4
            ' writes 3 into ActCode position 2 and selects field 3.
            Case 3 To 7
                Mid$(ActCode, 2, 1) = XNum - 1
                ALoc = XNum - 1
            ' 70 and 80 map to fields 9 and 10 (7 + 2, 8 + 2), matching the tens map in
            ' HexGetActCode.
            Case 70, 80
                Mid$(ActCode, 3, 2) = XNum
                ALoc = CInt(XNum / 10) + 2
            Case Else
                ' Other values fill positions 3–4 and select field XNum / 10 + 6. For example, 50
                ' selects field 11 and 20 selects field 8, which again matches the tens map.
                Mid$(ActCode, 3, 2) = XNum
                ALoc = CInt(XNum / 10) + 6
        End Select
        ' Only the A group is repainted, because only HexACol changed.
        HexACol(ALoc) = 2
        HexSyncLabs("A")
    End Sub
End Class
