' Handles clicks on the hexagon "active" label grids and keeps their selection state in the
' parallel arrays HexACol, HexCCol, HexSCol and HexZCol. In these arrays 0 marks an entry that
' ignores clicks, 1 an entry that is off and 2 one that is on. The label-level handlers read
' HexMode and send each click to the matching worker: HexActClick for the A grid, HexCActClick for
' the CT grid, or HexSActClick and HexZActClick for the formation and zone modes. Each worker
' toggles entries inside exclusive groups, turns entry 0 ("all") back on when nothing else is
' chosen, then calls HexSyncLabs and recomputes ActCode or CTCode. HexCmdActClick finds a label by
' its caption, and HexSetActsFromCode rebuilds the A state from a digit string. Most routines use
' On Error with Resume Next, so a failing statement is skipped and execution carries on.
Imports System.Data.OleDb
Imports System.Windows.Controls
Imports SharpGL
Imports SharpGL.SceneGraph
Imports System.Speech.Synthesis

Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "Variables"

#End Region

#Region "MDI"


    ''' <summary>
    ''' Updates the A grid for a click on entry id, and may first move into the CT grid when a CT
    ''' formation is loaded. Show decides whether marks, lists and outputs are redrawn afterwards.
    ''' </summary>
    Private Sub HexActClick(ByVal id As Integer, ByVal Show As Boolean)
        ' The Fin handler runs Resume Next, so any runtime error skips only the statement that
        ' raised it.
        On Error GoTo Fin
        Dim N As Integer
        Dim I As Integer
        Dim X As Integer
        Dim M As Integer
        Dim J As Integer
        Dim Y As Integer
        Dim K As Integer
        Dim Z As Integer
        Dim C As Integer
        Dim R As Integer
        Dim CB As String
        Dim FErr As Boolean

        ' Clicking "all" puts entry 13 back to 1 even if it was 0, so it can be chosen again.
        If id = 0 Then HexACol(13) = 1
        If HexACol(id) = 0 Then Exit Sub

        ' HexArkySet(False) always leaves Arky off, so every A click clears it.
        HexArkySet(False)
        MarkAsActive(False)
        ' With no CT formation loaded, the CT branch is skipped and only the A grid is updated.
        If CTForm = 0 Then

            GoTo JUST_X

        End If

        ' HexCTSet is asked to enter CT mode, and the code carries on only if it leaves HexMode at
        ' 1.
        If HexMode = 0 Then
            HexCTSet()
            If HexMode <> 1 Then GoTo JUST_X
        End If

        ' When CT mode is active, entry 1 hands over to the CT grid: C entry 0 and entry 17 go on,
        ' entries 1–15 that are not 0 go off, two captions are copied, and HexMode becomes 2.
        If id = 1 Then

            HexCCol(0) = 2
            For I = 1 To 15
                If HexCCol(I) <> 0 Then HexCCol(I) = 1
            Next I
            HexCLab17.Content = HexALab1.Content.ToString
            HexCLab2.Content = HexALab2.Content.ToString
            HexCCol(17) = 2
            GrdCTActives.Visibility = Windows.Visibility.Visible
            HexMode = 2
            ' Only the heavy refresh depends on Show. HexSyncLabs still runs below.
            If Show = True Then
                HexCTGetActives()
                CTCode = HexCTGetCode()
                HexCTSetActMark()
                ListCalls(0)
            End If
            HexSyncLabs("")
            Exit Sub

        End If

JUST_X:
        ' A disabled ComForms shows that a CT or zone view was active, so the A view is restored:
        ' the CT grid is hidden, the combos are enabled again, the F and R labels are reset and
        ' the zone display restarts.
        If ComForms.IsEnabled = False Then
            HexZOn(0)
            GrdCTActives.Visibility = Windows.Visibility.Hidden
            ComForms.IsEnabled = True
            ComFGroups.IsEnabled = True
            HexSetFasrLabs("F")
            HexSetFasrLabs("R")
            HexZStart()
        End If
        ' Entry 15 is dropped by any other click, and entries 11 and 12 are forced selectable
        ' before each click.
        If id <> 15 Then HexACol(15) = 1
        If HexACol(11) = 0 Then HexACol(11) = 1
        If HexACol(12) = 0 Then HexACol(12) = 1
        Select Case id
            Case 0

                For I = 0 To 15
                    If HexACol(I) <> 0 Then HexACol(I) = 1
                Next I
                HexACol(0) = 2


            ' Clicking an entry that is on turns it off. Otherwise it becomes the only entry on
            ' within 1–6. Example: with 3 on, clicking 5 sets 3 to 1 and 5 to 2, and clicking 5
            ' again sets it to 1.
            Case 1 To 6

                HexACol(0) = 1
                If HexACol(id) = 2 Then
                    HexACol(id) = 1
                Else
                    For C = 1 To 6
                        If HexACol(C) <> 0 Then HexACol(C) = 1
                    Next C
                    HexACol(id) = 2
                End If


            Case 7 To 12

                HexACol(0) = 1
                If HexACol(id) = 2 Then
                    HexACol(id) = 1
                Else
                    For C = 7 To 12
                        If HexACol(C) <> 0 Then HexACol(C) = 1
                    Next C
                    HexACol(id) = 2
                End If


            ' Entry 13 can only be turned on if every entry that is on in 1–10 has a tag exactly 4
            ' characters long. Any other length blocks it without a message.
            Case 13
                If HexACol(id) = 2 Then
                    HexACol(id) = 1
                Else
                    FErr = False
                    For C = 1 To 10
                        If HexACol(C) = 2 Then
                            If Len(HexATag(C)) <> 4 Then
                                FErr = True
                                Exit For
                            End If
                        End If
                    Next C
                    If FErr = False Then HexACol(id) = 2
                End If


            ' Entry 14 turns off everything else in 1–15, "all" included.
            Case 14
                If HexACol(id) = 2 Then
                    HexACol(id) = 1
                Else
                    For I = 1 To 15
                        If HexACol(I) <> 0 Then HexACol(I) = 1
                    Next I
                    HexACol(id) = 2
                    HexACol(0) = 1
                End If

        End Select


        ' Entry 0 is turned back on when no entry in 1–15 other than 13 is on, so 13 alone still
        ' counts as "all". A selected entry 20 also counts when it was the one clicked.
        FErr = False
        For C = 1 To 15
            If C <> 13 And HexACol(C) = 2 Then
                FErr = True
                Exit For
            End If
        Next C
        If id = 20 And HexACol(20) = 2 Then FErr = True
        If FErr = False Then HexACol(0) = 2


        ' Entries 15 and 20 toggle. If on, the entry is turned off, "all" goes on and 1–12 are
        ' cleared. If off, 5–12, 0 and 14 are cleared and the entry goes on, while 1–4 are kept.
        ' Example: with 3 and 9 on, clicking 15 keeps 3 and clears 9.
        If id = 15 Or id = 20 Then

            Select Case HexACol(id)

                Case 2

                    HexACol(id) = 1
                    HexACol(0) = 2
                    For M = 1 To 12
                        If HexACol(M) <> 0 Then HexACol(M) = 1
                    Next M


                Case 1

                    For J = 5 To 12
                        If HexACol(J) <> 0 Then HexACol(J) = 1
                    Next J
                    HexACol(0) = 1
                    HexACol(14) = 1
                    HexACol(id) = 2


            End Select

        End If
        HexSyncLabs("")

        ' ActCode is recomputed only after the labels have been synced.
        ActCode = HexGetActCode()

        ' Clears the ShellAct flags, removes the CT outline, then re-marks, relists and checks
        ' outputs for HexForm.
        If Show Then
            For X = 0 To 12
                ShellAct(X) = False
            Next X

            HexCTOutline(False)

            HexSetActMark()
            ListCalls(0)
            CheckOuts(HexForm)

        End If

        Exit Sub
Fin:
        Resume Next

    End Sub


    ''' <summary>
    ''' Routes CT grid label clicks. Ids 16 and 2 leave the CT view and replay the matching A
    ''' clicks. Every other id, including those that fall through from mode 3, goes to HexCActClick.
    ''' </summary>
    Private Sub HexCActLabelClick(ByVal id As Integer, ByVal show As Boolean)
        On Error GoTo Fin

        If HexCCol(id) = 0 Then Exit Sub
        ActChanged = True
        If id = 16 Or id = 2 Then

            Select Case HexMode

                Case 3

                    ' If HexCTGetFormation still leaves HexForm at 0, the code beeps and falls
                    ' through to the normal CT click. Otherwise it returns to mode 0 and replays A
                    ' click 0, plus A click 2 for id 2.
                    If HexShad Then
                        HexForm = 0
                        EndForm = 0
                        HexCTGetFormation()
                        If HexForm = 0 Then
                            VBeep(1)
                        Else
                            HexMode = 0
                            HexActClick(0, show)
                            If id = 2 Then HexActClick(2, show)
                            HexSetActMark()
                            Exit Sub
                        End If
                    End If


                Case Is < 3

                    ' Mode 2 is lowered to 1 so that HexActClick skips its CT switch and goes
                    ' straight to restoring the A view.
                    If HexMode = 2 Then HexMode = 1
                    GrdCTActives.Visibility = Windows.Visibility.Hidden
                    HexActClick(0, show)
                    If id = 2 Then HexActClick(2, show)

                    HexSetActMark()
                    Exit Sub


            End Select

        End If


        ' CT marks are refreshed only while the CT grid is shown.
        HexCActClick(id, show)
        If GrdCTActives.Visibility = Windows.Visibility.Visible Then HexCTSetActMark()

        Exit Sub
Fin:
        Resume Next

    End Sub
    ''' <summary>
    ''' Works like HexActClick but on HexCCol. Id 17 means "all" and maps onto entry 0. Group 3–6
    ''' clears all of 1–6, and entry 13 needs 2-character tags. Some choices here also change A
    ''' entries 9, 10 and 13.
    ''' </summary>
    Private Sub HexCActClick(ByVal id As Integer, ByVal Show As Boolean)
        On Error GoTo Fin
        Dim N As Integer
        Dim I As Integer
        Dim X As Integer
        Dim Y As Integer
        Dim K As Integer
        Dim Z As Integer
        Dim CC As String
        Dim FErr As Boolean

        If HexCCol(id) = 0 Then Exit Sub

        ' Each CT click resets Arky to off, as in the A grid.
        HexArkySet(False)

        If id <> 15 Then HexCCol(15) = 1
        If HexCCol(11) = 0 Then HexCCol(11) = 1
        If HexCCol(12) = 0 Then HexCCol(12) = 1

        Select Case id

            Case 17

                For I = 0 To 15
                    If HexCCol(I) <> 0 Then HexCCol(I) = 1
                Next I
                HexCCol(0) = 2


            Case 3 To 6

                HexCCol(0) = 1
                If HexCCol(id) = 2 Then
                    HexCCol(id) = 1
                Else
                    For I = 1 To 6
                        If HexCCol(I) <> 0 Then HexCCol(I) = 1
                    Next I
                    HexCCol(id) = 2
                End If


            Case 7 To 12

                HexCCol(0) = 1
                If HexCCol(id) = 2 Then
                    HexCCol(id) = 1
                Else
                    For I = 7 To 12
                        If HexCCol(I) <> 0 Then HexCCol(I) = 1
                    Next I
                    HexCCol(id) = 2
                    ' Choosing C entry 9 or 10 sets entry 13 to 1 whatever its previous value.
                    If id = 9 Or id = 10 Then HexCCol(13) = 1
                End If


            Case 13
                If HexCCol(id) = 2 Then
                    HexCCol(id) = 1
                Else
                    FErr = False
                    For I = 1 To 10
                        If HexCCol(I) = 2 Then
                            If Len(HexCTag(I)) <> 2 Then
                                FErr = True
                                Exit For
                            End If
                        End If
                    Next I
                    If FErr = False Then
                        HexCCol(id) = 2
                        ' Turning on C entry 13 drops A entries 9 and 10 to 1, unless they are 0.
                        If HexACol(9) <> 0 Then HexACol(9) = 1
                        If HexACol(10) <> 0 Then HexACol(10) = 1
                    End If
                End If


            Case 14
                If HexCCol(id) = 2 Then
                    HexCCol(id) = 1
                Else
                    For I = 1 To 15
                        If HexCCol(I) <> 0 Then HexCCol(I) = 1
                    Next I
                    HexCCol(id) = 2
                    ' C entry 14 also forces A entry 13 to 1.
                    HexACol(13) = 1
                    HexCCol(0) = 1
                End If

        End Select


        ' Same "all" rule as the A grid: entry 13 does not count as a selection.
        FErr = False
        For I = 1 To 15
            If I <> 13 And HexCCol(I) = 2 Then
                FErr = True
                Exit For
            End If
        Next I
        If id = 20 And HexCCol(20) = 2 Then FErr = True
        If FErr = False Then HexCCol(0) = 2


        If id = 15 Or id = 20 Then

            Select Case HexCCol(id)

                Case 2

                    HexCCol(id) = 1
                    HexCCol(0) = 2
                    For I = 1 To 12
                        If HexCCol(I) <> 0 Then HexCCol(I) = 1
                    Next I


                Case 1

                    For I = 5 To 12
                        If HexCCol(I) <> 0 Then HexCCol(I) = 1
                    Next I
                    HexCCol(0) = 1
                    HexCCol(14) = 1
                    HexCCol(id) = 2


            End Select

        End If

        ' Unlike the A grid, ShellAct is cleared here whether or not Show is set.
        For I = 0 To 12
            ShellAct(I) = False
        Next I

        HexSyncLabs("")
        CTCode = HexCTGetCode()
        ' No redraw happens during loading, and none happens in modes 4 and up, where HexZActClick
        ' does its own.
        If Show And HexMode < 4 Then
            If IsLoad = False Then
                HexCTSetActMark()

                ListCalls(0)

            End If
        End If

        Exit Sub
Fin:
        Resume Next

    End Sub


    ''' <summary>
    ''' Maps formation label clicks to mode changes. Ids 3–4 enter mode 4 with zone entry 2 on, 5–6
    ''' enter mode 5, and 7 acts as zone entry 3. Ids 1 and 2 first leave the CT view through C
    ''' label 16.
    ''' </summary>
    Private Sub HexSActLabelClick(ByVal id As Integer, ByVal Show As Boolean)
        On Error GoTo Fin

        Select Case id

            Case 3, 4

                HexSActClick(4, Show)
                HexZCol(2) = 2
                HexZCol(0) = 1
                HexZLab0.Visibility = Windows.Visibility.Visible

            Case 5, 6

                HexSActClick(5, Show)
                HexZCol(0) = 1
                HexZLab0.Visibility = Windows.Visibility.Visible

            Case 7

                HexZActClick(3, Show)
                HexZCol(0) = 1
                HexZLab0.Visibility = Windows.Visibility.Visible

            Case 1

                HexCActLabelClick(16, Show)
                HexSActClick(5, Show)


            Case 2

                HexCActLabelClick(16, Show)
                HexSActClick(4, Show)

        End Select
        HexSyncLabs("")

        Exit Sub
Fin:
        Resume Next

    End Sub
    ''' <summary>
    ''' Enters mode 4 or 5 (id). If a formation is stored in the HexZFormLab tag, it is decoded into
    ''' the CT globals. Otherwise only the zone mode is initialised.
    ''' </summary>
    Private Sub HexSActClick(ByVal id As Integer, ByVal Show As Boolean)
        Dim I As Integer
        Dim L As Label
        Dim X As Integer
        ' Because CTP starts non-empty, for ids other than 4 and 5 the branch choice below rests
        ' on HexMode alone.
        Dim CTP As String = "something"
        Dim CTA As String = ""

        On Error GoTo Fin

        L = GrdMain.FindName("HexSLab" & id)
        ' Val of a non-numeric Uid gives 0, which also makes the click be ignored.
        If HexSCol(id) = 0 Or Val(L.Uid.ToString) = 0 Then Exit Sub

        If id = 4 Or id = 5 Then

            L = GrdMain.FindName("HexZFormLab" & id)
            CTP = L.Tag.ToString

        End If

        If HexMode < 2 Or CTP = "" Then

            HexMode = id
            HexZInitMode()

        Else

            If CTP <> "" And id = 5 Then CTP = CTP & "00"

            HexMode = id
            ' Tag layout: characters 1–3 are CTForm, 4 is CTArr, 5 is CTFlip, 6–21 are 16
            ' characters of index pairs, and 22–25 are the four name letters.
            CTForm = Mid(CTP, 1, 3)
            CTArr = Mid(CTP, 4, 1)
            CTFlip = Mid(CTP, 5, 1)
            CTA = Mid(CTP, 6, 16)
            For I = 1 To 4
                CTNameLab(I) = Mid(CTP, 21 + I, 1)
            Next I

            For I = 1 To 8
                CTIndices(I) = 0
            Next I

            For I = 1 To 6
                ActMark(I) = 0
            Next I

            ' Only the first character of each pair is looked up. Its 1-based position in HexNums
            ' (1–12) goes into slot (I+1)/2. Example: at I=3 the character found at position 4
            ' sets CTIndices(2)=4 and ActMark(4)=1. A character that is not found leaves the slot
            ' at 0.
            For I = 1 To Len(CTA) Step 2

                For X = 1 To 12
                    If Mid(CTA, I, 1) = Mid(HexNums, X, 1) Then
                        CTIndices(Int(I + 1) / 2) = X
                        If X < 7 Then ActMark(X) = 1
                        Exit For
                    End If
                Next X
            Next I

            HexCTGetActives()

        End If


        ' Entries 4 and 5 are exclusive. Entries 6 and 7 copy 5, and entry 3 copies 4.
        For I = 4 To 5
            If HexSCol(I) <> 0 Then HexSCol(I) = 1
        Next I
        HexSCol(id) = 2
        HexSCol(6) = HexSCol(5)
        HexSCol(7) = HexSCol(5)
        HexSCol(3) = HexSCol(4)

        HexArkySet(False)
        ' The CT grid restarts at "all". Mode 5 also turns on C entry 3.
        HexCActClick(17, Show)

        If id = 5 Then HexCActClick(3, Show)

        SyncZoneLabels()
        HexZMarkActs(True)
        HexZOn(2)
        HexSyncLabs("")
        If Show Then ListCalls(0)

        Exit Sub
Fin:
        Resume Next

    End Sub

    ''' <summary>
    ''' Handles zone label clicks. In modes 4 and 5 the zone ids pass to HexCActClick as CT ids.
    ''' Entry 0 may first reload the formation.
    ''' </summary>
    Private Sub HexZActClick(ByVal id As Integer, ByVal show As Boolean)
        Dim I As Integer
        Dim H As Integer

        On Error Resume Next
        If HexZCol(id) = 0 Then Exit Sub

        If id = 0 Then
            ' H is the negated first three digits of the zone tag, falling back to minus CTForm.
            ' Example: "012" gives CTEnd = -12. A zero or negative number skips the reload.
            H = CInt(Mid(HexZTag(0), 1, 3)) * -1
            If H = 0 Then H = CTForm * -1
            If H < 0 Then
                CTEnd = H
                HexZGetFormation()

            End If
        End If

        If HexMode = 4 Then
            If id = 2 Then


                HexCActClick(17, show)


            Else
                HexCActClick(id, show)
            End If
        End If

        If HexMode = 5 Then

            ' In mode 5, clicking zone 5 while it is on switches it off and is treated as a click
            ' on 3.
            If id = 5 And HexZCol(5) = 2 Then
                SetLabCol("HexZLab", 5, 1)
                id = 3

            End If
            ' Zone 3 resets the CT grid to "all" and then selects C entry 3.
            If id = 3 Then

                HexCActClick(17, show)
                HexCActClick(3, show)


            Else
                HexCActClick(id, show)
            End If

        End If

        SyncZoneLabels()
        CTCode = HexCTGetCode()
        ' Modes above 1 refresh the CT marks, lower modes the A marks.
        If show Then
            If IsLoad = False Then
                If HexMode > 1 Then
                    HexCTSetActMark()
                Else
                    HexSetActMark()
                End If
                ListCalls(0)

            End If
        End If


    End Sub

    ''' <summary>
    ''' With clk False the entry is first set to 2, so the toggle below always lands on 1, which is
    ''' off. With clk True, states 0 and 1 turn Arky on and 2 turns it off.
    ''' </summary>
    Private Sub HexArkySet(ByVal clk As Boolean)
        'sets or unsets the Arky setting on HEXACT screen
        On Error GoTo Fin

        If clk = False Then HexACol(19) = 2

        If HexACol(19) = 0 Or HexACol(19) = 1 Then

            HexACol(19) = 2
            HexArkLab0.Background = GetColor(2)
            HexArkLab1.Background = GetColor(2)
            HexArkLab2.Background = GetColor(2)
            IsArky = True

        Else

            HexACol(19) = 1
            HexArkLab0.Background = GetColor(1)
            HexArkLab1.Background = GetColor(1)
            HexArkLab2.Background = GetColor(1)
            IsArky = False

        End If

        Exit Sub
Fin:
        Resume Next

    End Sub
    ''' <summary>
    ''' Builds an uppercase name from the first three digits of Acts. The first two digits pick
    ''' columns from the FormGroups row for FGroup, or names from GetActName. The third digit always
    ''' picks from GetActName. A digit of 0 adds nothing.
    ''' </summary>
    Private Function HexGetActNameFromCode(ByVal Acts As String, ByVal FGroup As Integer) As String
        Dim I As Integer
        Dim ID As Integer
        Dim DA As OleDbDataAdapter
        Dim DS As DataSet
        Dim RO As DataRow
        Dim FnTxt As String = ""
        DS = New DataSet
        Dim SQ As String = ""
        On Error Resume Next

        SQ = "SELECT * FROM FormGroups WHERE FGroup = " & FGroup & ";"
        DA = New OleDbDataAdapter(SQ, Connection)
        ' If no row matches, Rows(0) raises an error and, under Resume Next, that piece of the
        ' name is left out.
        DA.Fill(DS, "Group")

        ID = CInt(Mid(Acts, 1, 1))
        ' Digit 1 reads column digit+2. Example: "230" reads column 4, then GetActName(15,
        ' CTForm), and skips the third part.
        If ID <> 0 Then FnTxt = DS.Tables("Group").Rows(0).Item(ID + 2).ToString & " "

        ID = CInt(Mid(Acts, 2, 1))
        If ID <> 0 Then
            Select Case ID

                Case 1, 2

                    FnTxt = FnTxt & DS.Tables("Group").Rows(0).Item(ID + 8).ToString & " "


                Case 3, 4

                    FnTxt = FnTxt & GetActName(ID + 12, CTForm) & " "


                Case 5, 6

                    FnTxt = FnTxt & GetActName(ID + 6, CTForm) & " "


                Case 7, 8

                    FnTxt = FnTxt & GetActName(ID + 2, CTForm) & " "


            End Select
        End If

        ID = CInt(Mid(Acts, 3, 1))
        If ID <> 0 Then FnTxt = FnTxt & GetActName(ID + 12, CTForm) & " "

        Return UCase(Trim(FnTxt))

    End Function
    ''' <summary>
    ''' Searches the visible grid for a label whose caption matches cap. The zone grid wins over the
    ''' CT grid, and the CT grid over the A grid. Returns the label's state before any change (1 or
    ''' 2), or 0 if none matched.
    ''' </summary>
    Private Function HexCmdActClick(ByVal cap As String, ByVal mode As Integer) As Integer
        'mode is the value if you want TO turn it on, TO turn it off or just Return the value 
        'mode 0 =  return value
        'mode 1 =  turn on
        'mode 2 =  turn off
        'a value of 0 is returned if it is nOt found Or on already
        'values of 1 Or 2 returned mean it is being turned on Or off.
        Dim GRD As Grid = GrdMain.FindName("GrdHexActives")
        Dim N As Integer 'stores value of currently selected label marked by cap
        Dim IDS As Integer 'stores the label id of the selected label 
        Dim CAP2 As String 'stores text for capition being compared 
        Dim LAB As Label 'used as a placeholder for stepping thru label grids
        Dim SLIDE As Object
        Dim XX As String
        XX = ""
        CAP2 = ""
        On Error Resume Next


        If GrdCTActives.Visibility = Windows.Visibility.Visible Then GRD = GrdMain.FindName("GrdCTActives")
        If GrdZActives.Visibility = Windows.Visibility.Visible Then GRD = GrdMain.FindName("GrdZActives")
        'cycle thru labels in the GRD grid to compare text To cap value...
        For Each SLIDE In GRD.Children
            LAB = SLIDE
            If LAB.Name = "HexCLab0" Then Continue For
            CAP2 = LAB.Content.ToString
            ' Short captions are widened so that patterns written for the long names still match.
            If CAP2 = "O8" Then CAP2 = "OUT8"
            If CAP2 = "C4" Then CAP2 = "CT4"
            If CAP2 Like cap Then
                ' Labels with the colour 0 background are skipped, and the first remaining match
                ' is used. The comparison is by reference (Is), so it holds only when the
                ' background is the same object GetColor returns.
                If LAB.Background IsNot GetColor(0) Then
                    XX = LAB.Name
                    If LAB.Background Is GetColor(2) Then N = 2 Else N = 1
                    Exit For
                End If
            End If
        Next SLIDE

        If XX = "" Then Return 0

        If mode = 0 Then Return N


        ' AT THIS POINT WE HAVE FOUND CURREN CALL!

        IDS = CInt(Mid(XX, 8))

        ' The name prefix picks the array, and the digits after its 7 characters give the entry,
        ' e.g. "HexCLab13" is entry 13. Mode 1 sets the entry to 1 directly. Mode 2 runs that
        ' grid's click handler with Show False.
        Select Case Mid(XX, 1, 7)

            Case "HexALab"

                Select Case mode

                    Case 1

                        HexACol(IDS) = 1
                    Case 2

                        HexActLabelClick(IDS, False)

                End Select

            Case "HexCLab"

                Select Case mode

                    Case 1

                        HexCCol(IDS) = 1
                    Case 2

                        HexCActLabelClick(IDS, False)

                End Select

            Case "HexSLab"

                Select Case mode

                    Case 1

                        HexSCol(IDS) = 1
                    Case 2

                        HexSActLabelClick(IDS, False)

                End Select

            Case "HexZLab"

                Select Case mode

                    Case 1

                        HexZCol(IDS) = 1
                    Case 2

                        HexZActClick(IDS, False)

                End Select

        End Select
        Return N

    End Function
    ''' <summary>
    ''' Resets the grid for the current mode to its unselected state. The A grid turns "all" on, and
    ''' the CT grid turns on entry 1 instead of 0. The zone grid turns nothing on, and entries 1–2
    ''' of the CT and zone grids keep their states.
    ''' </summary>
    Private Sub HexSetToAll()
        Dim I As Integer
        On Error Resume Next

        Select Case HexMode

            Case 0, 1
                For I = 1 To 15
                    If HexACol(I) > 0 Then HexACol(I) = 1
                Next I
                ' Entry 20 is set to 1 even if it was 0.
                HexACol(20) = 1
                HexACol(0) = 2


            Case 2, 3

                For I = 3 To 15
                    If HexCCol(I) > 0 Then HexCCol(I) = 1
                Next I
                HexCCol(20) = 1
                HexCCol(1) = 2

            Case 4, 5

                For I = 3 To 15
                    If HexZCol(I) > 0 Then HexZCol(I) = 1
                Next I
                HexZCol(20) = 1

        End Select


    End Sub
    ''' <summary>
    ''' Rebuilds the A grid from characters 2–4 of ActStr, and ignores character 1. Example: "0213"
    ''' turns on entries 2, 7 and 15.
    ''' </summary>
    Private Sub HexSetActsFromCode(ByVal ActStr As String)
        'sets up the mdi according to what is in the Actstr passed in as a parmaeter
        Dim ActToSet As Integer
        On Error Resume Next


        ' Only the A modes are handled, and other modes are left untouched.
        If HexMode <> 0 And HexMode <> 1 Then Exit Sub

        HexSetToAll()

        ' An empty string stops after the reset, without setting ActChanged or syncing the labels.
        If ActStr = "" Then Exit Sub

        ActToSet = CInt(Mid(ActStr, 2, 1))
        If ActToSet > 0 Then
            HexACol(0) = 1
            HexACol(ActToSet) = 2
        End If


        ActToSet = CInt(Mid(ActStr, 3, 1))
        If ActToSet > 0 Then
            HexACol(0) = 1
            ' Digits 1, 2, 5 and 6 map to entries 7, 8, 11 and 12, digits 7 and 8 to entries 9 and
            ' 10, 3 to entry 15 and 4 to entry 20.
            Select Case ActToSet

                Case 1, 2, 5, 6
                    HexACol(ActToSet + 6) = 2
                Case 7, 8
                    HexACol(ActToSet + 2) = 2
                Case 3
                    HexACol(15) = 2
                Case 4
                    HexACol(20) = 2

            End Select
        End If


        ActToSet = CInt(Mid(ActStr, 4, 1))
        If ActToSet > 0 Then
            ' The fourth digit maps to entry digit+12. Only digit 2 (entry 14) turns "all" off.
            HexACol(ActToSet + 12) = 2
            If ActToSet = 2 Then
                HexACol(0) = 1
            End If
        End If
        ActChanged = True
        HexSyncLabs("A")
    End Sub

#End Region

End Class
