' Handles the info panel's key box, the status beeper and its timers, grid snapshots, and lookups
' of formation, move and command data for the main window. Text typed into BoxKey is filtered by
' KeyInput down to capital letters and two fixed dashes. BtInfOKClicked then treats that text
' either as a command word that changes admin, test and panel state, or as a 17-character
' activation key that goes on to GetLicense. VBeep and IsNotLicensed both arm the shared one-shot
' MainTimer and put a number in its Tag that tells MainTimer_Tick which action to run. Group
' lookups read FGroupList and HexGroupList, which the two list loaders fill with FormID as the
' index, while the per-form and move lookups query Connection afresh on each call. Most members
' run under On Error Resume Next, so a failing step is skipped and the later steps still run.
Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Dispatches on the trimmed key-box text. A known command word changes admin, test or panel
    ''' state, and anything else is taken as an activation key. The command cases are matched
    ''' case-sensitively; only the fallback phrase check applies UCase.
    ''' </summary>
    Private Sub BtInfOKClicked()
        '===========================================================================================
        Dim uStr As String = ""
        Dim i As Integer

        ' With Resume Next, a failing step such as a clipboard call is skipped and the remaining
        ' visibility changes in the same case still run.
        On Error Resume Next
        '---------------------------------------
        ' Check codes
        '---------------------------------------
        uStr = Trim(BoxKey.Text)
        Select Case uStr
            ' An empty entry is the reset: it leaves admin and test mode, hides the admin-only
            ' labels and buttons again, closes the panels and hides the roll grid.
            Case ""
                Admin = 0
                TestOn = False
                FlowCallLab1.Visibility = Windows.Visibility.Collapsed
                FlowCallLab2.Visibility = Windows.Visibility.Collapsed
                FlowLab1.Visibility = Windows.Visibility.Collapsed
                FlowLab2.Visibility = Windows.Visibility.Collapsed
                FlowLab3.Visibility = Windows.Visibility.Collapsed
                FlowLab4.Visibility = Windows.Visibility.Collapsed
                ' The copy happens before the clear, so the TestMsg text gathered since TEST was
                ' entered ends up on the clipboard.
                Clipboard.SetText(TestMsg)
                TestMsg = ""
                Player.BtDemo.Visibility = Windows.Visibility.Hidden
                Player.ChkMoves.Visibility = Windows.Visibility.Hidden
                Routines.BtRoutSpk.Visibility = Windows.Visibility.Hidden
                VBeep(5)
                HidePanels()
                GrdRoll.Visibility = Windows.Visibility.Collapsed
                Routines.BtRoutSpk.Visibility = Windows.Visibility.Hidden

            ' Level 1 is the exact value that the FLOWSEARCH, FLOWCODES, AUTOTESTALL and ANIMATION
            ' cases check. This case also reveals the labels and buttons that the empty-entry case
            ' hides.
            Case "ADMINON"
                Admin = 1
                FlowCallLab1.Visibility = Windows.Visibility.Visible
                FlowCallLab2.Visibility = Windows.Visibility.Visible
                FlowLab1.Visibility = Windows.Visibility.Visible
                FlowLab2.Visibility = Windows.Visibility.Visible
                FlowLab3.Visibility = Windows.Visibility.Visible
                FlowLab4.Visibility = Windows.Visibility.Visible
                LbActCode.Visibility = Windows.Visibility.Visible
                Player.BtDemo.Visibility = Windows.Visibility.Visible
                Player.ChkMoves.Visibility = Windows.Visibility.Visible
                Routines.BtRoutSpk.Visibility = Windows.Visibility.Visible

                VBeep(4)
                HidePanels()
                BoxKey.Text = ""

            ' Starts a fresh TestMsg, which the empty-entry case later copies to the clipboard.
            Case "TEST"
                TestOn = True
                TestMsg = ""
                BoxKey.Text = ""

            Case "ROLLEDIT"
                VBeep(4)
                GrdRoll.Visibility = Windows.Visibility.Visible
                BoxKey.Text = ""
                HidePanels()

            ' FORMID and FGROUP call the same lister with False and True, as CALLID and CALLNAME
            ' do for calls. Each then clears the box and closes the panels.
            Case "FORMID"
                GetListOfForms(False)
                BoxKey.Text = ""
                HidePanels()

            Case "FGROUP"
                GetListOfForms(True)
                BoxKey.Text = ""
                HidePanels()

            Case "CALLID"
                GetListOfCalls(False)
                BoxKey.Text = ""
                HidePanels()

            Case "CALLNAME"
                GetListOfCalls(True)
                BoxKey.Text = ""
                HidePanels()

            Case "STARTUP"
                TestItem("CCC")
                VBeep(4)
                TestItem("RRR")

            Case "FLOWSEARCH"
                ' Admin-gated commands do nothing unless Admin is exactly 1. Once RECORD has set
                ' it to 2, they are ignored again until ADMINON is entered.
                If Admin = 1 Then
                    FlowSearch()
                End If

            Case "FLOWCODES"
                If Admin = 1 Then
                    FlowCodes()
                End If

            Case "AUTOTESTALL"
                If Admin = 1 Then
                    AutoTestAll()
                    GrdInfo.Visibility = Windows.Visibility.Hidden
                End If

            Case "AUTOGO"
                AutoEndLess = True
                VBeep(4)

            Case "AUTOEND"
                AutoEndLess = False
                VBeep(4)

            Case "COPYADDSTACK"
                AddToStack(0, "Copy")
                VBeep(4)

            ' Only level 1 can flip IsAnimated, but the info panel is hidden whatever the admin
            ' level.
            Case "ANIMATION"
                If Admin = 1 Then
                    If IsAnimated = True Then
                        IsAnimated = False
                    Else
                        IsAnimated = True
                    End If
                End If
                GrdInfo.Visibility = Windows.Visibility.Hidden

            ' Level 2 changes no control visibility and turns off the level-1 commands.
            Case "RECORD"
                Admin = 2
                Routines.Txt10.Text = ""
                VBeep(4)

            Case "TESTLABELS"
                TestLabels()

            Case Else
                If UCase(uStr) = "DORBEVIOSFOREVER" Then
                    'End of license (12/31/2016)
                    i = Math.Abs(DateDiff(DateInterval.Day, Today, CDate("12/31/2016")))
                    uStr = "000000005000" & Format(i, "0000") & "99"
                    TestItem("General Override")
                Else
                    ' An activation key must be exactly 17 characters with dashes at positions 6
                    ' and 12, which is the shape KeyInput produces. The double negation amounts to
                    ' requiring all three conditions.
                    If Not (Not Len(uStr) = 17 Or Not Mid(uStr, 6, 1) = "-" Or Not Mid(uStr, 12, 1) = "-") Then
                        ' Strips the dashes, so ABCDE-FGHIJ-KLMNO becomes ABCDEFGHIJKLMNO, and
                        ' those 15 letters are what DecodeKey receives.
                        uStr = Mid(uStr, 1, 5) & Mid(uStr, 7, 5) & Mid(uStr, 13, 5)
                        uStr = DecodeKey(uStr)
                    Else
                        ' A malformed key stops here with a message, so GetLicense is not reached.
                        Msg = "Could not read activation key. Please check entry."
                        CallMessage(1, 2, 2, "Activation")
                        Exit Sub
                    End If
                End If
                ' Both the decoded key and the fixed-phrase string reach GetLicense through this
                ' one call; command words never get here.
                GetLicense(False, uStr)
        End Select

    End Sub

    ''' <summary>
    ''' Copies the info grid to the clipboard at scale 1, with the green mode-4 beep as
    ''' confirmation.
    ''' </summary>
    Private Sub BtInfCopy_Click(sender As Object, e As RoutedEventArgs) Handles BtInfCopy.Click
        '===========================================================================================
        On Error Resume Next
        CopyGrid("GrdInfo", 1, False)
        VBeep(4)

    End Sub

    ''' <summary>
    ''' Rewrites BoxKey so it holds only uppercase A to Z, plus a dash wherever one sits at position
    ''' 6 or 12 of the raw text; digits, spaces and other characters are dropped. For example,
    ''' abcde-fghij-klmno becomes ABCDE-FGHIJ-KLMNO. AB1CD-EFGHI keeps its dash, but in the result
    ''' ABCD-EFGHI the dash is at position 5.
    ''' </summary>
    Private Sub KeyInput(sender As Object, e As RoutedEventArgs)
        '===========================================================================================
        Dim i As Integer
        Dim uStr As String = ""
        Dim lStr As String = ""
        Dim tStr As String = ""

        On Error Resume Next
        ' IsLoad is raised around the text assignment below, so a call arriving while that
        ' assignment runs leaves at once instead of filtering again.
        If IsLoad = True Then Exit Sub
        '---------------------------------------
        ' Filter out approved characters
        '---------------------------------------
        lStr = BoxKey.Text
        For i = 1 To Len(lStr)
            ' After UCase, Asc codes 65 to 90 are exactly the letters A to Z.
            If Asc(UCase(Mid(lStr, i, 1))) > 64 And Asc(UCase(Mid(lStr, i, 1))) < 91 Then tStr = tStr & UCase(Mid(lStr, i, 1))
            If Mid(lStr, i, 1) = "-" Then
                ' These dash positions refer to the unfiltered input, not to tStr.
                If i = 6 Or i = 12 Then
                    tStr = tStr & Mid(lStr, i, 1)
                End If
            End If
        Next
        '---------------------------------------
        ' Re-assign filtered string
        '---------------------------------------
        IsLoad = True
        BoxKey.Text = tStr
        ' Assigning Text resets the caret, so it is moved back to the end to let typing continue.
        BoxKey.CaretIndex = Len(tStr)
        IsLoad = False
        ' 17 characters is the full key length BtInfOKClicked accepts, so focus jumps to the OK
        ' button once it is reached.
        If Len(BoxKey.Text) = 17 Then InfoOkButton.Focus()

    End Sub

    ''' <summary>
    ''' Ignored while IsLoad is set, so values applied during loading are not pushed to the
    ''' synthesizer. CInt rounds the slider value to a whole rate.
    ''' </summary>
    Private Sub SpkSlider_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles SpkSlider.ValueChanged
        '===========================================================================================
        On Error Resume Next
        If IsLoad = True Then Exit Sub
        Synthesizer.Rate = CInt(SpkSlider.Value)

    End Sub

    Private Sub ComSpkVoice_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ComSpkVoice.SelectionChanged
        '===========================================================================================
        If IsLoad = True Then Exit Sub
        ' SelectedIndex is -1 when nothing is chosen, and the item's text is passed on as the
        ' voice name.
        If ComSpkVoice.SelectedIndex > -1 Then
            Synthesizer.SelectVoice(ComSpkVoice.SelectedItem.ToString)
        End If

    End Sub

    ''' <summary>
    ''' Sets WinFocus to 1 for a Voice sender and 0 for any other before showing the messenger.
    ''' MsgOn is cleared once ShowMessage returns.
    ''' </summary>
    Public Sub CallMessage(Mode As Integer, Buttons As Integer, Focus As Integer, Sender As String, _
                           Optional Input As String = "")
        '===========================================================================================
        On Error Resume Next
        ' Mid from position 1 with length 5 tests the first five characters, so any sender
        ' beginning with Voice matches.
        If Mid(Sender, 1, 5) = "Voice" Then
            WinFocus = 1
        Else
            WinFocus = 0
        End If
        Messenger.ShowMessage(Mode, Buttons, Focus, Sender, Input)
        MsgOn = False

    End Sub

    ''' <summary>
    ''' Shows the beeper outline in a colour chosen by Mode and arms MainTimer to restore it after
    ''' about a second. Only modes 3 and 4 switch DueTime to 1001, and only that value lets the
    ''' audible Beep play when ChkBeepOn is checked. Mode 2 and any unlisted mode keep the previous
    ''' stroke colour.
    ''' </summary>
    Public Sub VBeep(Mode As Integer)
        '===========================================================================================
        Dim DueTime As Integer = 1000

        On Error GoTo Ops
        ' While FlowNum is 0 or more, a beep becomes a FlowCodes call with MsgCode 99, and no
        ' colour or timer change happens.
        If FlowNum > -1 Then
            MsgCode = 99
            FlowCodes()
            Exit Sub
        End If

        Select Case Mode
            Case 0
                '---------------------------------------
                ' New action button
                '---------------------------------------
                Beeper.Stroke = Brushes.Red
            Case 1
                '---------------------------------------
                ' Syntax error
                '---------------------------------------
                Exec = 0
                RunOn(False)
                Beeper.Stroke = Brushes.Red
                If IsCustom > 0 Then CustFailed = True
            Case 3
                DueTime = 1001
                Beeper.Stroke = Brushes.MistyRose
            Case 4
                DueTime = 1001
                Beeper.Stroke = Brushes.LightGreen
            Case 5
                Beeper.Stroke = Brushes.NavajoWhite
            Case 6
                Beeper.Stroke = Brushes.Magenta
            Case 7
                Beeper.Stroke = Brushes.SkyBlue
        End Select
        If ChkBeepOn.IsChecked = True And Not DueTime = 1000 Then Beep()
        Beeper.Visibility = Windows.Visibility.Visible
        ' The Tag carries the same number as text, 1000 or 1001. MainTimer_Tick resets the stroke
        ' to LightGray for either value.
        MainTimer.Interval = New TimeSpan(0, 0, 0, 0, DueTime)
        MainTimer.Tag = CStr(DueTime)
        MainTimer.Start()
        Exit Sub
' Every error resumes at the next statement, so the routine behaves as if it ran under Resume Next
' throughout.
Ops:
        Resume Next

    End Sub

    Public Sub GetHelp()

    End Sub

    ''' <summary>
    ''' MainTimer is shared by several callers, each choosing its action through Tag. Stopping it
    ''' first makes every Start produce a single tick.
    ''' </summary>
    Private Sub MainTimer_Tick(sender As Object, e As EventArgs)
        '===========================================================================================
        On Error Resume Next
        MainTimer.Stop()
        Select Case MainTimer.Tag.ToString
            ' Tag 0 is moved on to 1 before drawing, so this checkers draw happens only once.
            Case "0"
                MainTimer.Tag = "1"
                DrawCheckers()
            Case "1000"
                Beeper.Stroke = Brushes.LightGray
            ' Rescales only when no scaling is in progress and the height ratio, rounded to two
            ' decimals, has changed. For example, an ActualHeight of 900 over a MainHeight of 600
            ' gives 1.50.
            Case "2000"
                If Not Scaling Then
                    If Not Scale = Format(ActualHeight / MainHeight, "0.00") Then
                        Scale = Format(ActualHeight / MainHeight, "0.00")
                        SetMainSize()
                        If FloorMode = 1 Then DrawCheckers()
                    End If
                End If
            ' This tag is set by IsNotLicensed; ten seconds later the evaluation notice and its
            ' controls are hidden, since Visibility value 1 is Hidden.
            Case "10000"   'FREE message
                Beeper.Visibility = 1
                GrdMsg.Visibility = 1
                BoxBasic.Visibility = 1
                ChkNoMsg.Visibility = 1
        End Select

        ' Runs after every tag, so the beeper outline always ends up LightGray after any tick.
        Beeper.Stroke = Brushes.LightGray

    End Sub

    Private Sub SpkTimer_Tick(sender As Object, e As EventArgs)
        '===========================================================================================
        On Error Resume Next

        ' Stops itself so the text is spoken once per Start; SpeakAsync returns without waiting
        ' for the speech to finish.
        SpkTimer.Stop()
        Synthesizer.SpeakAsync(SpkTxt)

    End Sub

    ''' <summary>
    ''' Clicking the notice dismisses it early and stops the timer, so the ten-second tick does not
    ''' fire afterwards.
    ''' </summary>
    Private Sub BoxBasic_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs) Handles BoxBasic.PreviewMouseDown
        '===========================================================================================
        On Error Resume Next
        MainTimer.Stop()
        GrdMsg.Visibility = 1
        BoxBasic.Visibility = 1
        ChkNoMsg.Visibility = 1

    End Sub

    Private Sub BtFloorCopy_Click(sender As Object, e As RoutedEventArgs) Handles BtFloorCopy.Click
        '===========================================================================================
        On Error Resume Next
        ' Sends the floor grid through the same clipboard path as the info-grid copy.
        CopyGrid("GrdFloor", 1, False)
        VBeep(4)

    End Sub

    Public Sub CopyGrid(nme As String, CopyScale As Double, ToWindow As Boolean)
        '===========================================================================================
        '---------------------------------------
        ' Copy Grids to clipboard or window as image
        '---------------------------------------
        Dim tGrid As Grid = CType(GrdMain.FindName(nme), Grid)
        Dim H, W As Double
        Dim wh As Boolean
        Dim t, l As Double
        Dim fh As Boolean
        Dim rtb As RenderTargetBitmap, dv As DrawingVisual, dc As DrawingContext

        On Error GoTo Ops
        Select Case ToWindow
            Case False
                If BtViewN.Visibility = Windows.Visibility.Visible Then
                    '---------------------------------------
                    ' Hide Buttons
                    '---------------------------------------
                    wh = True
                    BtViewN.Visibility = Windows.Visibility.Hidden
                    BtViewE.Visibility = Windows.Visibility.Hidden
                    BtViewS.Visibility = Windows.Visibility.Hidden
                    BtViewW.Visibility = Windows.Visibility.Hidden
                End If
                LbCopyRight.Visibility = Windows.Visibility.Visible
                '---------------------------------------
                ' Hide Flowlines if on
                '---------------------------------------
                If GrdFlow.Visibility = Windows.Visibility.Visible Then
                    GrdFlow.Visibility = Windows.Visibility.Hidden
                    fh = True
                End If
                ' The brush rectangle is 3% wider and 2% taller than the grid and starts at -5
                ' times Scale, so the grid is drawn slightly enlarged and shifted up-left, and the
                ' bitmap crops the edges. For example, a 1000 by 600 grid at Scale 1 is drawn 1030
                ' by 612 from (-5, -5) into a 1000 by 600 bitmap.
                W = tGrid.ActualWidth * 1.03
                H = tGrid.ActualHeight * 1.02
                l = -5 * MainModule.Scale
                t = -5 * MainModule.Scale
            ' The window copy uses the grid's exact size with no offset.
            Case True
                W = tGrid.ActualWidth
                H = tGrid.ActualHeight
        End Select
        '---------------------------------------
        ' Draw grid at new size
        '---------------------------------------
        rtb = New RenderTargetBitmap(CInt(tGrid.ActualWidth * CopyScale), CInt(tGrid.ActualHeight * CopyScale), _
                                     96, 96, PixelFormats.Default)
        dv = New DrawingVisual
        dc = dv.RenderOpen
        ' Ending the Using block closes the DrawingContext, which must happen before Render can
        ' use the visual's content.
        Using dc
            dc.DrawRectangle(New VisualBrush(tGrid), Nothing, _
                            New Rect(New Point(l, t), New Size(W * CopyScale, H * CopyScale)))
        End Using
        '---------------------------------------
        ' Write new drawingvisual to rendertargetbitmap
        '---------------------------------------
        rtb.Render(dv)
        Select Case ToWindow
            Case True
                DDDWindow.DDDFloor.Source = rtb
            Case False
                '---------------------------------------
                ' Write rect to clipboard as image 
                ' then restore visibility
                '---------------------------------------
                Clipboard.SetImage(rtb)
        End Select
        ' Restoration runs after either path, and because errors resume at the next line, a failed
        ' capture still reaches these restores.
        LbCopyRight.Visibility = Windows.Visibility.Hidden
        If wh = True Then
            BtViewN.Visibility = Windows.Visibility.Visible
            BtViewE.Visibility = Windows.Visibility.Visible
            BtViewS.Visibility = Windows.Visibility.Visible
            BtViewW.Visibility = Windows.Visibility.Visible
        End If
        If fh = True Then GrdFlow.Visibility = Windows.Visibility.Visible
        Exit Sub
Ops:
        Resume Next

    End Sub

    ''' <summary>
    ''' Returns False at once when Licensed is positive. Otherwise, unless ChkNoMsg is ticked, it
    ''' shows the evaluation notice and starts the ten-second tick that hides it. In both of those
    ''' cases it returns True.
    ''' </summary>
    Public Function IsNotLicensed() As Boolean
        '===========================================================================================
        On Error Resume Next
        '---------------------------------------
        ' On form entry, test for a valid
        ' license.  Print eval notice if false
        '---------------------------------------
        If Licensed > 0 Then
            IsNotLicensed = False
            Exit Function
        End If
        If ChkNoMsg.IsChecked = Not (CBool(True)) Then
            ' Visibility value 0 is Visible; MainTimer_Tick and the BoxBasic click hide these same
            ' controls again.
            BoxBasic.Visibility = 0
            LbWait.Content = ""
            ChkNoMsg.Visibility = 0
            GrdMsg.Visibility = 0
            MainTimer.Interval = New TimeSpan(0, 0, 0, 0, 10000)
            MainTimer.Tag = "10000"
            MainTimer.Start()
        End If
        IsNotLicensed = True

    End Function

    Public Function GetCmdName(CmdID As Integer) As String
        '===========================================================================================
        '---------------------------------------
        ' Fetch command name from array
        '---------------------------------------
        On Error Resume Next
        Return CallArray(CmdID).Spoken

    End Function

    ''' <summary>
    ''' Returns the formation's name and description, each padded to 20 characters, followed by its
    ''' group. It returns an empty string for id 0 or when no row matches. For example, name Square,
    ''' description Home and group 3 give Square plus 14 spaces, Home plus 16 spaces, then 3. The
    ''' hex flag picks the HexForms table instead of Formations.
    ''' </summary>
    Public Function GetFormName(id As Integer, hex As Boolean) As String
        '===========================================================================================
        Dim adp As OleDbDataAdapter
        Dim ds As DataSet, nme As String = "", sql As String = ""

        ds = New DataSet
        On Error Resume Next
        '---------------------------------------
        ' Get formation name
        ' (and type if Standard formation set)
        '---------------------------------------
        If Id = 0 Then Return ""
        Select Case hex
            Case False
                sql = "SELECT Name, Description, FGroup, Index FROM " & _
                      "Formations WHERE FormID = " & CStr(Id) & ";"
            Case True
                sql = "SELECT Name, Description, FGroup FROM " & _
                      "HexForms WHERE FormID = " & CStr(Id) & ";"
        End Select
        adp = New OleDbDataAdapter(sql, Connection)
        adp.Fill(ds, "Form")
        If ds.Tables("Form").Rows.Count = 0 Then
            nme = ""
            Return nme
        End If
        '---------------------------------------
        ' Get name, description, group
        '---------------------------------------
        nme = ds.Tables("Form").Rows(0).Item(0).ToString.PadRight(20) & _
              ds.Tables("Form").Rows(0).Item(1).ToString.PadRight(20)
        nme = nme & ds.Tables("Form").Rows(0).Item(2).ToString
        ' As a side effect, MsgCode is set to the Index column, which the Formations query selects
        ' as its fourth field.
        MsgCode = ds.Tables("Form").Rows(0).Item(3)
        Return nme

    End Function

    ''' <summary>
    ''' Reads the cached group lists, so LoadFormLists or LoadHexFormList must have run first.
    ''' Standard IDs above 350 give 0, and an index past the end of the list jumps to Ops, which
    ''' also yields 0.
    ''' </summary>
    Public Function GetFGroup(FormID As Integer, Hex As Boolean) As Integer
        '===========================================================================================
        On Error GoTo Ops
        Select Case Hex
            Case False
                If FormID > 350 Then Return 0
                Return FGroupList.Item(FormID)
            Case True
                Return HexGroupList.Item(FormID)
        End Select
Ops:
        Return 0

    End Function

    ''' <summary>
    ''' Returns column i of the first Formations row for FormID as text. Because of SELECT *, the
    ''' column positions follow the table's own order.
    ''' </summary>
    Public Function GetIndexOfActives(FormID As Integer, i As Integer) As String
        '===========================================================================================
        Dim adp As OleDbDataAdapter
        Dim ds As New DataSet, sql As String = ""

        On Error Resume Next
        sql = "SELECT * FROM Formations WHERE FormID = " & CStr(FormID) & ";"
        adp = New OleDbDataAdapter(sql, Connection)
        adp.Fill(ds, "Forms")
        GetIndexOfActives = ds.Tables("Forms").Rows(0).Item(i).ToString

    End Function

    ''' <summary>
    ''' Uses the same table choice as GetFormName, Formations when Hex is False and HexForms when
    ''' True, and returns the ArrCode text of the first row.
    ''' </summary>
    Public Function GetFormArrCode(id As Integer, Hex As Boolean) As String
        '===========================================================================================
        Dim adp As OleDbDataAdapter
        Dim ds As New DataSet, sql As String = ""

        On Error Resume Next
        '---------------------------------------
        ' Get formation code
        '---------------------------------------
        Select Case Hex
            Case False
                sql = "SELECT ArrCode From Formations WHERE FormID = " & CStr(id) & ";"
            Case True
                sql = "SELECT ArrCode From HexForms WHERE FormID = " & CStr(id) & ";"
        End Select
        adp = New OleDbDataAdapter(sql, Connection)
        adp.Fill(ds, "Form")
        Return ds.Tables("Form").Rows(0).Item(0).ToString

    End Function

    ''' <summary>
    ''' Like GetIndexOfActives, reads column fld of the formation row by position; the field value
    ''' is converted to the String return type.
    ''' </summary>
    Public Function GetFormData(id As Integer, fld As Integer) As String
        '===========================================================================================
        '---------------------------------------
        ' Return db field
        '---------------------------------------
        Dim adp As OleDbDataAdapter, ds As DataSet, sql As String, dat As String = ""

        ds = New DataSet
        sql = ""
        On Error Resume Next
        sql = "SELECT * FROM Formations WHERE FormID=" & CStr(id) & ";"
        adp = New OleDbDataAdapter(sql, Connection)
        adp.Fill(ds, "Forms")
        Return ds.Tables("Forms").Rows(0).Item(fld)

    End Function

    ''' <summary>
    ''' Returns the Move text for MvID, or an empty string when no row matches.
    ''' </summary>
    Public Function GetMove(MvID As Integer) As String
        '===========================================================================================
        '---------------------------------------
        ' Get move from db
        '---------------------------------------
        Dim adp As OleDbDataAdapter, ds As New DataSet, nme As String, sql As String = ""
        On Error Resume Next
        sql = "SELECT Move From Moves WHERE MvID=" & CStr(MvID) & ";"
        adp = New OleDbDataAdapter(sql, Connection)
        adp.Fill(ds, "Moves")
        If ds.Tables("Moves").Rows.Count = 0 Then
            nme = ""
            Return nme
        End If
        nme = ds.Tables("Moves").Rows(0).Item(0).ToString
        Return nme

    End Function

    ''' <summary>
    ''' Maps dancer codes to couple labels. The tens digit picks boys (1) or girls (2), and a units
    ''' digit of 1 or 3 versus 2 or 4 picks the couple pair. So 13 gives Boys 1+3, 22 gives Girls
    ''' 2+4, and any other code gives an empty string.
    ''' </summary>
    Private Function GetDancer(i As Integer) As String
        '===========================================================================================
        On Error Resume Next
        Select Case i
            Case 11, 13
                Return "Boys 1+3"
            Case 12, 14
                Return "Boys 2+4"
            Case 21, 23
                Return "Girls 1+3"
            Case 22, 24
                Return "Girls 2+4"
            Case Else
                Return ""
        End Select

    End Function

    ''' <summary>
    ''' Builds FGroupList and FStandardList so that a list position equals a FormID. The last row of
    ''' the ordered query holds the highest FormID. Both lists get that many plus one default
    ''' entries, and each row then overwrites its own slot. With IDs 1, 2 and 5, the lists have 6
    ''' entries, and slots 0, 3 and 4 keep 0 and "0".
    ''' </summary>
    Private Sub LoadFormLists()
        '===========================================================================================
        Dim adp As OleDbDataAdapter
        Dim ds As New DataSet, sql As String = ""
        Dim i, j As Integer

        On Error Resume Next
        '---------------------------------------
        ' Create standard formation group list
        '---------------------------------------
        FGroupList.Clear()
        FStandardList.Clear()
        sql = "SELECT FormID, FGroup, Standard from Formations ORDER BY FormID;"
        adp = New OleDbDataAdapter(sql, Connection)
        adp.Fill(ds, "FGroups")
        ' On an empty table this read fails and is skipped, so i stays 0 and one default entry is
        ' added to each list.
        i = CInt(ds.Tables("FGroups").Rows(ds.Tables("FGroups").Rows.Count - 1).Item(0))
        For j = 0 To i
            FGroupList.Add(0)
            FStandardList.Add("0")
        Next
        For j = 0 To ds.Tables("FGroups").Rows.Count - 1
            FGroupList(CInt(ds.Tables("FGroups").Rows(j).Item(0))) = _
                         CInt(ds.Tables("FGroups").Rows(j).Item(1))
            FStandardList(CInt(ds.Tables("FGroups").Rows(j).Item(0))) = _
                         ds.Tables("FGroups").Rows(j).Item(2).ToString
        Next

    End Sub

    ''' <summary>
    ''' Follows the same scheme as LoadFormLists for HexForms, filling only HexGroupList with group
    ''' numbers indexed by FormID.
    ''' </summary>
    Private Sub LoadHexFormList()
        '===========================================================================================
        Dim adp As OleDbDataAdapter
        Dim ds As New DataSet, sql As String = ""
        Dim i, j As Integer

        On Error Resume Next
        '---------------------------------------
        ' Create hex formation group list
        '---------------------------------------
        HexGroupList.Clear()
        sql = "SELECT FormID, FGroup from HexForms ORDER BY FormID;"
        adp = New OleDbDataAdapter(sql, Connection)
        adp.Fill(ds, "FGroups")
        i = CInt(ds.Tables("FGroups").Rows(ds.Tables("FGroups").Rows.Count - 1).Item(0))
        For j = 0 To i
            HexGroupList.Add(0)
        Next
        For j = 0 To ds.Tables("FGroups").Rows.Count - 1
            HexGroupList(CInt(ds.Tables("FGroups").Rows(j).Item(0))) = _
                          CInt(ds.Tables("FGroups").Rows(j).Item(1))
        Next

    End Sub

    ''' <summary>
    ''' Before a click on the group list takes effect, pending routine changes are checked; if
    ''' ReadyToQuit returns False, the event is marked handled and the routine exits.
    ''' </summary>
    Private Sub ComFGroups_PreviewMouseUp(sender As Object, e As MouseButtonEventArgs) Handles ComFGroups.PreviewMouseUp
        '===========================================================================================
        Dim Lit As ListBoxItem
        Dim i As Integer

        On Error Resume Next
        '---------------------------------------
        ' Check for unsaved changes
        '---------------------------------------
        If Not BtRoutSave.Background Is Brushes.LightGray Then
            If Not ReadyToQuit() Then
                e.Handled = True
                Exit Sub
            End If
        End If
        '---------------------------------------
        ' Send selected item to Chat recipient
        '---------------------------------------
        If Chat = 2 Then
            For i = 0 To ComFGroups.Items.Count - 1
                Lit = CType(ComFGroups.ItemContainerGenerator.ContainerFromIndex(i), ListBoxItem)
                If Not IsNothing(Lit) Then
                    If Lit.IsMouseOver Then
                        ChatSend("IIG" & Format(i, "000") & UserName.PadRight(15) & "XYZ")
                        e.Handled = True
                        Exit For
                    End If
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Applies the same pending-change check and chat send as the group list, but with the IIF
    ''' prefix for formations.
    ''' </summary>
    Private Sub ComForms_PreviewMouseUp(sender As Object, e As MouseButtonEventArgs) Handles ComForms.PreviewMouseUp
        '===========================================================================================
        Dim Lit As ListBoxItem
        Dim i As Integer

        On Error Resume Next
        '---------------------------------------
        ' Check for unsaved changes
        '---------------------------------------
        If Not BtRoutSave.Background Is Brushes.LightGray Then
            If Not ReadyToQuit() Then
                e.Handled = True
                Exit Sub
            End If
        End If
        '---------------------------------------
        ' Send selected item to Chat recipient
        '---------------------------------------
        If Chat = 2 Then
            For i = 0 To ComForms.Items.Count - 1
                Lit = CType(ComForms.ItemContainerGenerator.ContainerFromIndex(i), ListBoxItem)
                If Not IsNothing(Lit) Then
                    If Lit.IsMouseOver Then
                        ChatSend("IIF" & Format(i, "000") & UserName.PadRight(15) & "XYZ")
                        e.Handled = True
                        Exit For
                    End If
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Tag keeps the selected group's ListItemID even during loading. Listing the forms and
    ''' redrawing the checkers happen only when neither IsLoad nor Immune is set.
    ''' </summary>
    Private Sub ComFGroups_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ComFGroups.SelectionChanged
        '===========================================================================================
        Dim i As Integer

        On Error Resume Next
        If ComFGroups.SelectedIndex < 0 Then Exit Sub
        i = CType(ComFGroups.SelectedItem, MainModule.ListItem).ListItemID
        ComFGroups.Tag = CStr(i)
        If IsLoad = True Or Immune = True Then Exit Sub
        ListForms(i, 0, True)
        If Checkers Then WriteCheckers()

    End Sub

End Class
