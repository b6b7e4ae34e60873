Imports System.IO
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "COMBI MODE"

    ''' <summary>
    ''' CMStr is read by fixed character positions: 1-3 first lead-in call, 5-7 call variable, 8-11
    ''' apply code, 18 call selection, 20-21 first limit code, 22-24 second lead-in call, 25-28
    ''' second apply code, 29-30 second limit code, 31 and 32 the two durations.
    ''' </summary>
    Private Sub InitCustomCombi(ByVal CMStr As String, ByVal CInd As Integer)

        Dim DancCode As String = ""                                         'Call code used to set the current activities
        Dim LimitCode As Integer                                            'Limit call code, cleared when matched in the limit list
        Dim CMLCt As Integer                                                'Combi lead-in call ID
        Dim AVar As Integer                                                 'Call variable value
        Dim LInd As Integer                                                 'List index value
        Dim LiT As String = ""                                              'Single character insitial duration value
        Dim AltStr As String = ""                                           'The alternate variable name to display on the combimode label

        ' Any failing step is skipped and the load carries on with the next statement, so a short
        ' or malformed CMStr can leave some controls unset rather than stopping the load.
        On Error GoTo ExceptCICC

        If CInd = 14 Then                                                   'The dancer call code is held in chars 8 - 11
            DancCode = Mid(CMStr, 8, 4)
        Else
            ' The rotation comes from the current ActCode, not from CMStr.
            DancCode = Mid(ActCode, 1, 1) & Mid(CMStr, 9, 3)                'Else is held in chars 9 - 11 we just need to pre-fix a dummy rotation value
        End If

        '   Now set the current CallIndx value based on the current call code
        SetActsFromCode(DancCode)

        ' The rotation digit counts from 1, so it is reduced to a zero-based pair index.
        FasrClick("R", CInt(Mid(DancCode, 1, 1)) - 1, True)                 'Set the CPair value to the default initiating rotation value
        If CInt(Mid(CMStr, 18, 1)) = 1 Then                                 'Get the call selcection value
            ActCol(17) = 2                                                  'MOVED
        Else
            ActCol(17) = 1                                                  'NEXT
        End If

        AVar = CInt(Mid(CMStr, 5, 3))                                       'Get the call variable
        CMListActs()

        ' Filtering is switched on while the lead-in lists are matched and switched off again
        ' after CMInitCall.
        CMOnOFF(1)                                                          'This will highlight (filter) list items according to the current call's modifiers
        GrdCombiMode.Visibility = Windows.Visibility.Hidden
        CMLCt = CInt(Mid(CMStr, 1, 3))                                      '1st lead-in call

        If CMLCt > 0 Then                                                   'If we have a lead-in call
            AltStr = GetActNameFromCode(Mid(CMStr, 9, 3), AVar, False) & " "
            ' A name of "ALL " means there is no alternate variant, so only the call label is
            ' shown.
            If AltStr = "ALL " Then                                         'If call has no alt variants get the call label from the calls database
                CombiLabel1.Content = CallArray(CMLCt).ShortName
            Else
                CombiLabel1.Content = AltStr & CallArray(CMLCt).ShortName        'Else just get the call label from the activities database
            End If
            ' The tag starts with a six-digit call code, for example CMLCt 12 and AVar 3 give
            ' "012003", followed by the four-character apply code, AltActs and AltStr.
            CombiLabel1.Tag = Format(CMLCt * 1000 + AVar, "000000") &
                         Mid(CMStr, 8, 4) & AltActs & AltStr                'Package the call code, apply limit code, alt variants, and alt call name

            ' The matching loop clears this to 0 on a match. A stored limit code of 00 therefore
            ' passes the check even when no item matches.
            LimitCode = CInt(Mid(CMStr, 20, 2))

            For LInd = 0 To CMLimit1.Items.Count - 1                        'Match the limit call code to the library call list, and pass to the limit item drop list 1
                If CType(CMLimit1.Items(LInd), ListItem).ListItemID = LimitCode Then
                    CMLimit1.SelectedIndex = LInd
                    LimitCode = 0
                    Exit For
                End If
            Next LInd
            ' The load stops here, so the second lead-in and CMInitCall are not reached.
            If LimitCode <> 0 Then CustFailed = True : Exit Sub             'For some reason the limit code was not found so the custom call load has failed.
            LiT = Mid(CMStr, 31, 1)                                         'Get the lead-in duration code
            ' A digit code is replaced by the value from CMGetFraction before it is mapped to the
            ' slider.
            If IsNumeric(LiT) Then LiT = CMGetFraction(LiT)                 'If we have a fraction value insert it
            ' Letters map to slider steps: "a" gives 1, "b" gives 2.
            CMScroll1.Value = Asc(LiT) - 96                                 'Pack value to the call duration slider
        End If

        CMLCt = CInt(Mid(CMStr, 22, 3))                                     '2nd lead-in call
        If CMLCt > 0 Then                                                   'If we have a 2nd lead-in call
            AltStr = GetActNameFromCode(Mid(CMStr, 26, 3), AVar, False) & " "   'Get any alt variants or names
            If AltStr = "ALL " Then                                         'If call has no alt variants get the call label from the calls database
                CombiLabel2.Content = CallArray(CMLCt).ShortName
            Else
                CombiLabel2.Content = AltStr & CallArray(CMLCt).ShortName        'Else just get the call label from the activities database
            End If
            CombiLabel2.Tag = Format(CMLCt * 1000 + AVar, "000000") &
                         Mid(CMStr, 25, 4) & AltActs & AltStr               'Package the call code, apply limit code, alt variants, and alt call name
            LimitCode = CInt(Mid(CMStr, 29, 2))
            For LInd = 0 To CMLimit1.Items.Count - 1
                If CType(CMLimit2.Items(LInd), ListItem).ListItemID = LimitCode Then
                    CMLimit2.SelectedIndex = LInd
                    LimitCode = 0
                    Exit For
                End If
            Next LInd
            If LimitCode <> 0 Then CustFailed = True : Exit Sub             'For some reason the limit code was not found so the custom call load has failed.
            LiT = Mid(CMStr, 32, 1)                                         'Get the lead-in duration code
            If IsNumeric(LiT) Then LiT = CMGetFraction(LiT)                 'If we have a fraction value insert it
            CMScroll2.Value = Asc(LiT) - 96                                 'Pack value to the call duration slider
        End If

        ' These mode values must be in place before CMInitCall, which sets the duration and the
        ' start frames from them.
        ZMode = 5                                                           'Clear away any lead-in stream frames 
        Exec = 9
        MLoad = True

        CMInitCall()                                                        'Set call duration and get the current call start frames and cstep
        CMOnOFF(0)

Exit Sub
ExceptCICC:
        Resume Next
    End Sub

    ''' <summary>
    ''' Moves dancer 0 to a point dist units from dancer dcr along dcr's facing direction in frame
    ''' CStep. A negative dist places it on the opposite side.
    ''' </summary>
    Private Sub SetCPair(ByVal dcr As Integer, ByVal dist As Integer)

        Dim Dx As Integer                                   'The new adjacent x coordinate
        Dim Dy As Integer                                   'The new adjacent y coordinate
        Dim Cx As Integer                                   'The current dancer's x coordinate
        Dim Cy As Integer                                   'The current dancer's y coordinate
        Dim Ort As Integer                                  'The current dancer's orientation
        Dim i As Integer
        Dim Psn As Single                                   'The current dancer's radian unit

        On Error GoTo SCError

        Cx = ExFrames(CStep, dcr, 0)                        'Pickup the current frame values for the specified dancer
        Cy = ExFrames(CStep, dcr, 1)
        Ort = ExFrames(CStep, dcr, 2)
        Select Case Ort                                     'Derive the new adjacent coordinates position from the new dancer dist and orient values    
            Case 0 To 7
                ' Orientation runs 0 to 31 in four quadrants of 8 steps, so each step is pi/16.
                ' For Ort = 4 and dist = 100, Psn = pi/4, giving Dx = Cx + 70 and Dy = Cy - 70,
                ' since Fix truncates 70.71. An Ort outside 0 to 31 matches no case and leaves Dx
                ' and Dy at 0.
                Psn = (Math.PI / 2) * Ort / 8
                Dx = Cx + Fix(dist * Math.Cos(Psn))
                ' Y is subtracted here, so a smaller y lies in the direction of orientation 0 to
                ' 7.
                Dy = Cy - Fix(dist * Math.Sin(Psn))
            Case 8 To 15
                Psn = (Math.PI / 2) * (Ort - 8) / 8
                Dx = Cx - Fix(dist * Math.Sin(Psn))
                Dy = Cy - Fix(dist * Math.Cos(Psn))
            Case 16 To 23
                Psn = (Math.PI / 2) * (Ort - 16) / 8
                Dx = Cx - Fix(dist * Math.Cos(Psn))
                Dy = Cy + Fix(dist * Math.Sin(Psn))
            Case 24 To 31
                Psn = (Math.PI / 2) * (Ort - 24) / 8
                Dx = Cx + Fix(dist * Math.Sin(Psn))
                Dy = Cy + Fix(dist * Math.Cos(Psn))
        End Select

        ' Only pointer 0 stays active, so dancer 0 alone marks the new pair position.
        For i = 1 To DcNum                                  'Clear all pointers from Dancer[1] upwards
            ShellAct(i) = False
        Next
        ShellAct(0) = True                                  'Set all representsvalues for pointer 0 (which is dancer[0])
        ' Stored as a magnitude; the sign of dist only chooses the side.
        CDist = Math.Abs(dist)
        ExFrames(CStep, 0, 0) = Dx
        ExFrames(CStep, 0, 1) = Dy
        ExFrames(CStep, 0, 2) = Ort
        ' The display code is tied to the orientation, so Ort must be set first.
        ExDancer(0) = 7300 + Ort

        Exit Sub

SCError:
        Resume Next
    End Sub


#End Region

#Region "CALL EXPLORER"

    Private Sub BtRoutExplore_Click(sender As Object, e As RoutedEventArgs) Handles BtRoutExplore.Click

        On Error Resume Next

        ' The mode and quit checks run before ResetSquare, so a blocked request changes nothing on
        ' screen.
        If BlockedInMode("Explore") Or Not ReadyToQuit() Or Chat > 0 Then Exit Sub      'Only go vheck validity is some time is taken up getting list data
        ResetSquare()
        ' Layout mode 2 adds the B set of dancers to the shadows shown.
        If LayoutMode = 2 Then GetShadows("BORFI") Else GetShadows("ORFI")                    'Display the relevant dancers

        GrdMyCalls.Visibility = Windows.Visibility.Hidden

        GrdExplore.Visibility = Windows.Visibility.Visible
        BrdExplFwd.Visibility = Windows.Visibility.Visible
        BrdExplBacK.Visibility = Windows.Visibility.Visible
        BtRandomCall.Visibility = Windows.Visibility.Hidden

        ExplLoadCalls(False)

    End Sub

    Private Sub BtExploreDefs_Click(sender As Object, e As RoutedEventArgs) Handles BtExploreDefs.Click
        'Calldex Definition
        On Error Resume Next
        Dim CMDS As New DataSet
        Dim DXCalled As Integer
        Dim CallDef As String = ""
        Dim DocPage As Integer
        Dim sql As String = ""

        On Error Resume Next
        GrdExploreDef.Visibility = Windows.Visibility.Hidden
        TxtExploreDef.Text = ""
        If LstExploreCalls.SelectedIndex = -1 Then Exit Sub
        DXCalled = CType(LstExploreCalls.Items(LstExploreCalls.SelectedIndex), ListItem).ListItemID
        sql = "SELECT Definition FROM Calls WHERE CallID = " & DXCalled & ";"
        Dim da As OleDb.OleDbDataAdapter = New OleDb.OleDbDataAdapter(sql, Connection) 'Get the full name label for the call
        da.Fill(CMDS, "Calls")
        If Not IsNothing(CMDS.Tables("Calls").Rows(0)(0)) Then
            CallDef = CMDS.Tables("Calls").Rows(0)(0).ToString()        'Display the call definition in the live code pane
            ' A cross reference has the form "?n-ppp": n picks the definitions document (1, 2 or
            ' 3) and ppp is the page. For example, "X2-045" opens page 45 of Definitions_PLUS.xps.
            If Len(CallDef) = 6 And Mid(CallDef, 3, 1) = "-" Then         'This is actually a cross reference so open that page in the relevant help window
                DocPage = CInt(Mid(CallDef, 4, 3))
                Select Case Mid(CallDef, 2, 1)
                    Case "1" : ToHelpWindow("Definitions_MS.xps", DocPage, "")
                    Case "2" : ToHelpWindow("Definitions_PLUS.xps", DocPage, "")
                    Case "3" : ToHelpWindow("Definitions_A.xps", DocPage, "")
                End Select
            Else
                ' An empty definition leaves the pane hidden.
                If CallDef <> "" Then
                    TxtExploreDef.Text = CallDef
                    GrdExploreDef.Visibility = Windows.Visibility.Visible
                End If
            End If
        End If

    End Sub

    Private Sub BtExplDefClose_Click(sender As Object, e As RoutedEventArgs) Handles BtExplDefClose.Click
        On Error Resume Next
        GrdExploreDef.Visibility = Windows.Visibility.Hidden
    End Sub

    Private Sub ChkExploreFlip_Click(sender As Object, e As RoutedEventArgs) Handles ChkExploreFlip.Click
        On Error Resume Next
        ExplShow()
    End Sub

    Private Sub ExplCalls()
        On Error Resume Next
        ExplLoadCalls(False)
    End Sub

    Private Sub ExplForms()
        On Error Resume Next
        If LstExploreCalls.SelectedIndex > -1 Then ExplSelectCall(CType(LstExploreCalls.Items(LstExploreCalls.SelectedIndex), ListItem).ListItemID, False)
    End Sub

    Private Sub LstExploreCalls_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles LstExploreCalls.SelectionChanged
        On Error Resume Next
        GrdExploreDef.Visibility = Windows.Visibility.Hidden
        If IsLoad Then Exit Sub

        If LstExploreCalls.SelectedIndex > -1 Then ExplSelectCall(CType(LstExploreCalls.Items(LstExploreCalls.SelectedIndex), ListItem).ListItemID, False)
    End Sub

    Private Sub LstExploreForms_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles LstExploreForms.SelectionChanged
        On Error Resume Next
        ExplShow()
    End Sub

    Private Sub BtExploreClose_Click(sender As Object, e As RoutedEventArgs) Handles BtExploreClose.Click
        On Error Resume Next
        ' The random-call button is shown again only outside layout mode 3 and hex mode.
        If LayoutMode <> 3 And HexMode = -1 Then BtRandomCall.Visibility = Windows.Visibility.Visible
        GrdExplore.Visibility = Windows.Visibility.Hidden
        GetShadows("")
    End Sub

    Private Sub ImgExploreFwd_MouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles ImgExploreFwd.MouseDown
        On Error Resume Next
        ' Forward playback starts at frame 0. The stopwatch is reset so the first delay is
        ' measured from the press.
        CStep = 0
        RMode = 0
        ExTimer.Start()
        ExWatch.Reset()
    End Sub

    Private Sub ImgExploreBack_MouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles ImgExploreBack.MouseDown
        On Error Resume Next
        ' Backward playback starts at the last frame, CallLen, with RMode 1.
        CStep = CallLen

        RMode = 1
        ExTimer.Start()
        ExWatch.Reset()
    End Sub

    Public Sub ExplLoadCalls(ByVal ToCustom As Boolean)

        Dim i As Integer                                                    'reference counter
        Dim ci As Integer                                                   'record index from calls table
        Dim cg As Integer                                                   'call group value from calls table
        Dim ris As New DataSet
        Dim chk As CheckBox
        Dim TCN As String = ""                                              'Temp call name
        Dim sql As String
        Dim QuikExclude As Boolean                                          'Are we excluding by quick load user list
        Dim DefName As String = ""

        On Error GoTo LCExcept

        If Not ToCustom And MyCalls <> "" And ChkMyCalls.IsChecked Then QuikExclude = True

        GrdExploreDef.Visibility = Windows.Visibility.Hidden                'hide substitute call definition window 
        ' IsLoad stays set until the list is filled, which stops SelectionChanged from loading a
        ' call partway through.
        IsLoad = True
        ' The editor list only gets group 8 calls. The explorer takes groups below 9 except 5 and
        ' 6, and only rows with VAR of at least 0.
        If ToCustom Then                                                    'Called to supply calls to editor call list
            CallEditor.LstCustom.Items.Clear()
            CallEditor.LstApplied.Items.Clear()
            sql = "SELECT CallID, CGroup, Definition, Spk FROM Calls WHERE CGroup = 8 AND VAR > -1 ORDER BY Name ASC;"
        Else                                                                'Else Explorer call selection
            LstExploreCalls.Items.Clear()
            LstExploreForms.Items.Clear()
            sql = "SELECT CallID, CGroup, Definition, Spk FROM Calls WHERE CGroup < 9 AND NOT CGroup = 5 AND NOT CGroup = 6 AND VAR > -1 "
            Select Case HexMode
                ' Hex mode switches between calls with Hex below 2 and calls with Hex equal to 2
                ' only.
                Case -1 : sql = sql & " AND Hex < 2 ORDER BY Spk ASC;"       'This will pickup full diamond and O calls
                Case Else : sql = sql & " AND Hex = 2 ORDER BY Spk ASC;"     'This will pickup hex 'O' calls only
            End Select
        End If
        Dim da As OleDb.OleDbDataAdapter = New OleDb.OleDbDataAdapter(sql, Connection)   'Only used to populate call list
        da.Fill(ris, "Calls")                                                                       'The explorer and custom call dropdown lists

        For i = 0 To ris.Tables("Calls").Rows.Count - 1
            cg = CInt(ris.Tables("Calls").Rows(i)(1))                       'CGroup
            ' Each call group needs a check box named ChkExplore followed by its group number.
            ' Unchecked groups are skipped.
            If Not ToCustom Then chk = CType(GrdMain.FindName("ChkExplore" & cg), CheckBox)
            If Not ToCustom Then                                            'If called from the explorer
                If chk.IsChecked = False Then Continue For                  'Check to see if we are displaying this call group
            End If
            If Not ToCustom Then                                            'If called from the explorer 
                If IsNothing(ris.Tables("Calls").Rows(i)(2)) Then Continue For        'If a gap just skip to next in loop
                DefName = ris.Tables("Calls").Rows(i)(2).ToString()         'Else check the substitute code if any
                ' A six-character definition with "-" in place 3 is a cross reference. Those
                ' starting with "V" are variant calls and are listed only when variants are
                ' included.
                If Len(DefName) = 6 And Mid(DefName, 3, 1) = "-" Then     'Reject all variant calls and embeds
                    If Mid(DefName, 1, 1) = "V" Then                        'This is a variant call 
                        If ChkExploreCallVars.IsChecked = False Then Continue For      'Chk to see if we have specified inclusion of variant calls
                    End If
                End If
            End If
            ci = CInt(ris.Tables("Calls").Rows(i)(0))                       'CallID
            ' With the user list active, only calls flagged in InMyCalls are listed.
            If QuikExclude And Not CallArray(ci).InMyCalls Then Continue For    'If only user preferences for calls are displayed and 'ci' is not
            TCN = ris.Tables("Calls").Rows(i)(3).ToString()                   'a member of this list then we exit to next call name id

            ' When the Spk column is empty, the name from CallArray is used instead.
            If TCN = "" Then TCN = CallArray(ci).FullName                       'Add any call that has been through the call dumping routine in explore mode
            If ToCustom Then
                CallEditor.LstCustom.Items.Add(New ListItem(ci, "", TCN))   'Fill the passed list box with the selected call group records
            Else
                LstExploreCalls.Items.Add(New ListItem(ci, "", TCN))             'Fill the explorer list box with the selected call group records
            End If
        Next
        If ToCustom Then
            CallEditor.LstCustom.SelectedIndex = -1
        Else
            ' The placeholder has ID 0, so selecting it loads no call.
            If LstExploreCalls.Items.Count = 0 Then LstExploreCalls.Items.Add(New ListItem(0, "", "No program selected"))
            LstExploreCalls.SelectedIndex = -1                              'Removes the selection highlite bar preventing the populate
            'routine being fired from the list index change proc when called from the filaname selection
            LstExploreCalls.ScrollIntoView(LstExploreCalls.Items(0))
        End If

        IsLoad = False
        Exit Sub
LCExcept:
        Resume Next
    End Sub

    Public Sub ExplSelectCall(ByVal CallID As Integer, ByVal ToCustom As Boolean)

        Dim FormID As Integer                                               'FormID of the current Moves row
        Dim i As Integer                                                    'Reference counter for working through a for loop count
        Dim j As Integer                                                    'Reference counter for inner loops
        Dim tc As String = ""                                               'Formation draw record
        Dim AC As String = ""                                               'Program activity code
        Dim DC As String = ""                                               'Call in text format
        Dim ctn As String                                                   'Call trace name contents
        Dim FG As Integer                                                   'Formation group value
        Dim FR As Integer                                                   'Formation record value
        Dim MvID As Integer                                                 'Call ID * 1000 + formation record
        Dim LD As Integer                                                   'Used to test for a change in formation record
        Dim TAry As New List(Of String)                                     'A sortable array for Explorer activities
        Dim DRec As String = ""                                             'Program record
        Dim ris As New DataSet
        Dim ai As Integer                                                   'Activity array index
        Dim FT As String = ""                                               'Fournation record being processed
        Dim ExFRM As Boolean                                                'Are we excluding any forms from our exploration list
        Dim sql As String
        Dim HX As Boolean                                                   'Are we processing a hexagram call ?
        Dim LiLa As Label
        Dim arr As Integer
        Dim sFNme As String

        On Error GoTo SCSExcept

        If Admin = 1 Then LbExploreID.Content = "C " & CallID
        ' MyFormsList holds one character per FormID, and "0" excludes that form. Exclusion only
        ' applies when the list has its full 301 characters.
        If MyForms <> "" And ChkMyForms.IsChecked And Len(MyFormsList) = 301 Then ExFRM = True     'This would only be false if a user was selecting all forms list/call

        GrdExploreDef.Visibility = Windows.Visibility.Hidden
        Select Case HexMode                                                 'Get the activity records associated with each call
            Case -1
                sql = "SELECT * FROM Moves WHERE CallID = " & CallID & " ORDER BY CallID ASC;"
            Case Else
                sql = "SELECT * FROM HexMoves WHERE CallID = " & CallID & " ORDER BY CallID ASC;"
                HX = True
        End Select
        Dim da As OleDb.OleDbDataAdapter = New OleDb.OleDbDataAdapter(sql, Connection)
        da.Fill(ris, "Moves")
        For i = 0 To ris.Tables("Moves").Rows.Count - 1
            DRec = ris.Tables("Moves").Rows(i)(3).ToString()
            FormID = CInt(ris.Tables("Moves").Rows(i)(2))                        'FormID value (from 'Moves' table)
            If ExFRM And Mid(MyFormsList, FormID, 1) = "0" Then Continue For 'We are excluding this form
            FG = GetFGroup(FormID, HX)                                      'Get the formation group from the current FormID value 
            ' Each "X" in DRec starts a record. The next four characters are the activity code and
            ' the three after that are the formation record.
            For j = 1 To Len(DRec)                                          'Extract each single formation record from the program string, DRec
                If Mid(DRec, j, 1) = "X" Then                               'Extract each single formation record from the program string, DRec      
                    FR = CInt(Mid(DRec, j + 5, 3))                          'Extract the formation record
                    ' A formation record of 999 is never listed.
                    If FR = 999 Then Continue For
                    If ExFRM And Mid(MyFormsList, FR, 1) = "0" Then Continue For
                    ' This is a fixed-width key of form group, FormID and activity code. For
                    ' example, FG 3, FormID 12 and code "2107" give "030122107", so the string
                    ' sort orders entries by group and then by form.
                    FT = Format(FG, "00") & Format(FormID, "000") & Mid(DRec, j + 1, 4) 'Re-format the formation record,  FormID, Code
                    TAry.Add(FT)
                End If
            Next j
        Next
        TAry.Sort()                                                     'Force the array into formation record order
        ' IsLoad blocks the list SelectionChanged handlers while the lists are refilled.
        IsLoad = True
        If ToCustom Then CallEditor.LstApplied.Items.Clear() Else LstExploreForms.Items.Clear()         '   Empty the arrays for fresh filling
        For i = 0 To TAry.Count - 1
            FG = CInt(Mid(TAry(i), 1, 2))                               'Extract the Formation Group value from the list array record
            ' Characters 3 to 5 hold the FormID written into the key above, so from here FR is the
            ' FormID.
            FR = CInt(Mid(TAry(i), 3, 3))                               'Extract the Formation Record value from the list array record
            ' LD starts at 0, so the first entry always passes. When the box is unchecked, only
            ' the first activity of each formation is kept.
            If Not ChkExploreArrs.IsChecked And FR = LD Then Continue For       ' Reject formations if not selected and if this was previously added
            FT = GetFormName(FR, HX)                                    'Get the formation name
            If FR <> LD Then                                            'Place the formation name on the screen if not seen in the past event
                ctn = Trim(Mid(FT, 1, 20)) & Space(1) & Trim(Mid(FT, 21, 20))       'Get the shot form name
                If ToCustom Then
                    CallEditor.LstApplied.Items.Add(New ListItem(FR, "", ctn))  'Add any form name in explore mode
                Else
                    LstExploreForms.Items.Add(New ListItem(FR, "", ctn))        'Add any form name in explore mode
                End If
            End If
            ' Resetting arr means the first activity of every new formation is shown, even for the
            ' same dancer as the line before.
            If LD <> FR Then arr = -1                                   'Force a formation line change reference to the active dancer
            LD = FR                                                     'Record the formation record as previously added
            ' Combines the call and the formation into one ID, for example CallID 45 and FR 12
            ' give 45012. FR must stay below 1000 for this to hold.
            MvID = CallID * 1000 + FR                                   'Add the call ID plus the formation record in case a direct call to DB is needed 
            AC = Mid(TAry(i), 6, 4)                                     'Extract the activity name to be pre-fixed to the formation name
            ' The first character of the activity code is the dancer, counted from 1. A value of 1
            ' gives ai = 0, which means all dancers.
            ai = CInt(Mid(AC, 1, 1)) - 1                                'Get the designated dancer for this activity ready for comparisons
            ' Consecutive activities for the same dancer are collapsed unless modifiers are shown.
            ' The editor list always gets every activity.
            If Not ChkExploreActs.IsChecked And Not ToCustom And ai = arr Then Continue For          'Do not display activity for dancers in the same line unless triggered by the 'show modifiers flag'.
            arr = ai
            DC = Space(3)
            If ai = 0 Then
                DC = DC & "ALL ARR."
            Else
                Select Case HX
                    Case False
                        tc = GetFormData(FR, 22)                        'Get the current formation draw record
                        ' The first six characters of the draw record give the dancer number at
                        ' each position. The matching position selects the arrangement name.
                        For j = 1 To 6
                            If ai = CInt(Mid(tc, j, 1)) Then
                                DC = DC & GetArrName(j) & Space(1) & "ARR."     'Get the long form of the dancer name
                                Exit For
                            End If
                        Next
                    Case True
                        ' Hex dancer names come from the labels HexRLab1, HexRLab2 and so on in
                        ' the hex grid.
                        LiLa = CType(GrdHexFasr.FindName("HexRLab" & ai), Label)
                        DC = DC & LiLa.Content.ToString() & Space(1) & "ARR."

                End Select
            End If

            Select Case HX
                Case False
                    sFNme = GetActNameFromCode(Mid(AC, 2, 3), FR, False)
                Case True
                    sFNme = HexGetActNameFromCode(Mid(AC, 2, 3), FG)
            End Select

            DC = DC & Space(1) & sFNme & " active"
            If ToCustom Then
                CallEditor.LstApplied.Items.Add(New ListItem(MvID, AC, DC))         'Add any activities for this call in explore mode
            Else
                LstExploreForms.Items.Add(New ListItem(MvID, AC, DC))       'Add any activities for this call in explore mode
            End If

        Next
        IsLoad = False
        Exit Sub
SCSExcept:
        Resume Next
    End Sub


    Private Sub BtExploreCopy_Click(sender As Object, e As RoutedEventArgs) Handles BtExploreCopy.Click

        Dim i As Integer
        Dim sVal As String = ""

        On Error Resume Next
        Msg = "Going to copy the list of applications for this call to the Clipboard."
        Msg = Msg & vbNewLine & vbNewLine & "You can then paste the list into a text document" &
                vbNewLine & "using 'Ctrl' & 'V'"
        CallMessage(1, 3, 2, "", "Call Explorer")
        ' A MsgCode of 1 cancels the copy before the clipboard is touched.
        If MsgCode = 1 Then Exit Sub

        ' The clipboard text is a header, the indented call name, and then every line of the forms
        ' list in its displayed order.
        sVal = "APPLICATIONS FOR" & vbNewLine &
               "   " & CType(LstExploreCalls.Items(LstExploreCalls.SelectedIndex), ListItem).ListItemNme.ToString()
        For i = 0 To LstExploreForms.Items.Count - 1
            sVal = sVal & vbNewLine & CType(LstExploreForms.Items(i), ListItem).ListItemNme
        Next
        Clipboard.SetText(sVal)
        PrgOn(False)
        VBeep(4)


    End Sub


#End Region

End Class
