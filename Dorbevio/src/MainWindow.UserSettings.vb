' Loads and saves the user's preferences in eight rows of the Options table, where most settings
' are packed as fixed-position characters in one long text value. A single data adapter fills a
' DataSet from those rows, and a command builder lets each change be written back with Update.
' Mode 0 decodes the strings into window geometry, checkboxes, option buttons and module fields,
' and asks for a user name if none is stored. Mode 1 encodes the current controls back into the
' same character positions, and mode 2 resets the first fifty positions to the built-in defaults.
' Errors jump to a shared handler that reports the last checkpoint reached and resumes with the
' next statement.
Imports Microsoft.Win32
Imports System.Data
Imports System.Data.OleDb
Imports System.Runtime.InteropServices
Imports System.Windows.Interop
Imports System.Threading
Imports System.Threading.Thread
Imports System.Windows.Threading
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Controls
Imports System.Windows.Forms
Imports System.Windows

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Reading (mode 0) and writing (mode 1) must use the same character positions: a position
    ''' moved in one branch has to be moved in the other, or saved settings will load into the wrong
    ''' controls.
    ''' </summary>
    Sub UserSettings(Mode As Integer)
        'reads or updates user settings data from and to DB
        '0=read from DB
        '1=write to DB
        '2=new user - blank settings
        'uses data in Options table in DB
        Dim OC As String = "" 'OleDb command string
        Dim Cb As OleDbCommandBuilder
        Dim Dd As Integer 'data value
        ' Checkpoint number shown by the error handler, so a reported code points to the last
        ' section entered before the failure.
        Dim Fail As Integer 'tracks attempts
        Dim OLA As OleDbDataAdapter 'general
        Dim TS As String = "" 'Selected setting
        Dim TW As String 'Internal data
        Dim TX As String = "" 'AutoCaller settings
        Dim TM As String = "" 'PrefList string
        Dim DS As DataSet = New DataSet
        Dim Msg1 As String = "Error getting user settings"
        Dim G1 As Double
        Dim G2 As Integer
        Dim N1 As Integer
        Dim N2 As Integer
        Dim P1 As Integer
        Dim P2 As Integer
        ' Any failing statement shows Msg1 with the Fail code, then execution continues at the
        ' following statement, so a bad field skips only its own step.
        On Error GoTo ER1
        'configures User settings
        'reads new settings only if one has already been written previously
        'retrieves the User setting values
        Const Fv As String = "1.000000000000000046111001111100001010211011121001999999999999999"

        TW = ""

        'gets only the data we want from the Options table
        OC = "SELECT OptID, Text, Value from Options WHERE OptID=14 OR OptID=15 OR OptID=18 OR OptID=19 OR OptID=23 or OptID=24 or OptID=28 or OptID=29 ORDER BY OptID ASC;"
        ' With the query ordered by OptID, rows map by index as 0=14, 1=15, 2=18, 3=19, 4=23,
        ' 5=24, 6=28, 7=29, provided all eight rows exist; column 1 is Text and column 2 is Value.
        OLA = New OleDbDataAdapter(OC, Connection)
        OLA.Fill(DS, "Options")
        'autoupdates changes to the actual db table
        Cb = New OleDbCommandBuilder(OLA)
        ' Brackets quote the generated column names, so Text and Value work in the UPDATE that the
        ' builder derives from the SELECT.
        Cb.QuotePrefix = "["
        Cb.QuoteSuffix = "]"

        If Mode = 0 Then 'retrieve User settings

            ' Row 6 holds fifteen AutoCaller digits: one flag per position, except positions 10
            ' and 11, which hold a two-digit number.
            TS = DS.Tables("Options").Rows(6).Item(1).ToString 'gets autocall data
            If TS = "" Then
                Msg1 = "Error reading AutoCaller Settings"
                ' With this default, positions 10 and 11 are "3" and "0", so AutoNum below becomes
                ' 30.
                TS = "110010011300000" 'sets default values
                DS.Tables("Options").Rows(6).Item(1) = TS
                OLA.Update(DS, "Options")
            End If
            For N2 = 1 To 15
                ' Each character becomes an Integer, and any nonzero digit checks its control.
                Dd = Mid(TS, N2, 1)
                Select Case N2
                    Case 1 : AutoModOp.IsChecked = If(Dd <> 0, True, False)
                    Case 2 : AutoModUp.IsChecked = If(Dd <> 0, True, False)
                    Case 3 : AutoModGo.IsChecked = If(Dd <> 0, True, False)
                    Case 4 : AutoModOut.IsChecked = If(Dd <> 0, True, False)
                    Case 5 : AutoModSamp.IsChecked = If(Dd <> 0, True, False)
                    Case 6 : AutoOptNo.IsChecked = If(Dd <> 0, True, False)
                    Case 7 : AutoOptOnly.IsChecked = If(Dd <> 0, True, False)
                    Case 8 : AutoOptSel.IsChecked = If(Dd <> 0, True, False)
                    Case 9 : AutoModFlow.IsChecked = If(Dd <> 0, True, False)
                    ' These two digits are read together as AutoNum just after the loop.
                    Case 10, 11
                    Case 12 : AutoModCust.IsChecked = If(Dd <> 0, True, False)
                    Case 13 : AutoOptStandard.IsChecked = If(Dd <> 0, True, False)
                    Case 14 : AutoLessPlus.IsChecked = If(Dd <> 0, True, False)
                    Case 15 : AutoLessA.IsChecked = If(Dd <> 0, True, False)
                End Select
            Next
            AutoNum.Value = CInt(Mid(TS, 10, 2))
            AutoNumLab.Content = CStr(CInt(AutoNum.Value))
            TX = DS.Tables("Options").Rows(7).Item(1).ToString 'gets PrefList
            ' Entries look like "005 012 ", three digits and a space each. For that
            ' eight-character value the loop runs N2 = 1 and 5 and adds IDs 5 and 12. The save
            ' branch writes a trailing space after every entry, which lets the last one be
            ' reached.
            For N2 = 1 To Len(TX) - 3 Step 4 'each call is three numbers + a space
                Dd = Mid(TX, N2, 3)
                PrefList.Items.Add(New ListItem(Dd, "", CallArray(Dd).ShortName))
            Next

        End If

        ' Runs for every mode, so the later Mid assignments, which replace characters without
        ' lengthening the string, always have at least 66 positions to write into.
        TS = DS.Tables("Options").Rows(0).Item(1).ToString
        N1 = Len(TS)
        ' An empty value becomes 65 spaces plus "0", which sets the old-program flag at position
        ' 66 to off. A 50-character value keeps its text and gains 15 spaces plus "0".
        If N1 < 66 Then
            TS += Space(65 - N1)
            TS += "0"
            If Len(TS) <> 66 Then
                Msg1 = "Error adding Old Program option to saved settings"
            Else
                DS.Tables("Options").Rows(0).Item(1) = TS
                OLA.Update(DS, "Options")
            End If
        End If

        Select Case Mode
            Case 0 'retrieve User settings

                Msg1 = "Error reading User Settings"
                ' A padded blank string has a Val of 0, so a never-saved row is replaced here by
                ' the full default string Fv.
                If Val(TS) = 0.0 Or TS = "" Then 'if it hasn't been saved yet,
                    Fail = 1 'configure new user settings
                    TS = Fv 'reads in 'old' values if user settings haven't been saved yet
                    DS.Tables("Options").Rows(0).Item(1) = TS
                    OLA.Update(DS, "Options")
                End If

                ' ToString on a DBNull value gives an empty string rather than Nothing, so an
                ' empty stored value is still copied to the field and label.
                If IsNothing(DS.Tables("Options").Rows(4).Item(1).ToString) = False Then
                    Fail = 2
                    MyCalls = DS.Tables("Options").Rows(4).Item(1).ToString
                    LbMyCalls.Content = MyCalls
                End If

                If IsNothing(DS.Tables("Options").Rows(5).Item(1).ToString) = False Then
                    Fail = 3
                    MyForms = DS.Tables("Options").Rows(5).Item(1).ToString
                    LbMyForms.Content = MyForms
                End If

                ' Column 2 of row 3 holds the speech rate. Zero leaves the slider as it is, and
                ' the voice name is in column 1.
                If CInt(DS.Tables("Options").Rows(3).Item(2)) <> 0 Then
                    Fail = 4
                    SpkSlider.Value = CInt(DS.Tables("Options").Rows(3).Item(2))
                End If

                If DS.Tables("Options").Rows(3).Item(1).ToString <> "" Then
                    Fail = 5
                    SetSpkVoice(DS.Tables("Options").Rows(3).Item(1).ToString, True)
                End If

                ' Stays True until the end of this branch; because of Resume Next, it is still
                ' reset even if a step in between fails.
                IsLoad = True

                'window main screen attributes
                'Must be done before VIEW settings
                G1 = CDbl(Mid(TS, 1, 4)) 'scale
                ' The stored height is multiplied by the stored scale (for example "1.25" and
                ' "0800" give 1000) and is used only for the off-screen test below.
                G2 = CInt(Mid(TS, 5, 4)) * G1 'height
                If G2 = 0 Then G2 = MainHeight

                P1 = CInt(Mid(TS, 9, 4)) 'left
                P2 = CInt(Mid(TS, 13, 4)) 'top
                Fail = 6
                N1 = SystemParameters.PrimaryScreenWidth
                N2 = SystemParameters.PrimaryScreenHeight
                ' The window counts as off screen if it is taller than the primary screen, has a
                ' negative left or top, or starts within 300 pixels of the right or bottom edge.
                If G2 > N2 Or P1 < 0 Or P2 < 0 Or P1 > N1 - 300 Or P2 > N2 - 300 Then
                    Msg = "The Dorbevio window is set to show outside the primary monitor screen."
                    Msg += vbCrLf & vbCrLf & "Continue with this setting?"
                    CallMessage(2, 12, 4, "User Settings", "")
                    ' On reply code 3 the window is centred using its current size and the scale
                    ' goes back to 1. Any other reply keeps the stored position.
                    If MsgCode = 3 Then
                        P2 = CInt((N2 - Me.Height) / 2)
                        P1 = CInt((N1 - Me.Width) / 2)
                        G1 = 1 'reset to normal scale
                    End If

                End If

                Me.Top = P2
                Me.Left = P1
                Scale = G1
                DefaultScale = G1
                Fail = 7

                'main screen layout mode
                LayoutMode = Mid(TS, 17, 1)
                ' LayoutMode is a single digit from 0 to 3, and each value selects one layout
                ' option button.
                Select Case LayoutMode
                    Case 0 : OptIntro.IsChecked = True
                    Case 1 : OptListMode.IsChecked = True
                    Case 2 : OptLabelMode.IsChecked = True
                    Case 3 : OptMini.IsChecked = True
                End Select

                ConfigureMain()

                'these are the VIEW settings
                SpeedScroll.Value = CInt(Mid(TS, 18, 3))
                ' Position 18 holds a three-digit speed, for example "050", which sets both the
                ' scroll bar and the display speed.
                SetDSpeed(CInt(Mid(TS, 18, 3)))
                ToHelpWindow("SetCheck", 0, Mid(TS, 21, 1))
                DView = Mid(TS, 22, 1)
                ' Each single digit "0" or "1" is converted to Boolean by the assignment, with "1"
                ' giving checked.
                ChkColNumbers.IsChecked = Mid(TS, 23, 1)
                ChkColGray.IsChecked = Mid(TS, 24, 1)
                ChkColBW.IsChecked = Mid(TS, 25, 1)
                ChkColMark.IsChecked = Mid(TS, 26, 1)
                ChkIterate.IsChecked = Mid(TS, 27, 1)

                Fail = 8 'color scheme
                ' Row 1 holds the colour scheme digit, then the rotation digit, then any saved
                ' custom colour text. For example, "23" gives scheme 2 and rotation 3. A value
                ' shorter than two characters falls back to 1 and 1.
                If IsNothing(DS.Tables("Options").Rows(1).Item(1).ToString) Then
                    ColorScheme = 1
                    ColorRotation = 1
                Else
                    TW = DS.Tables("Options").Rows(1).Item(1).ToString
                    If Len(TW) < 2 Then
                        ColorScheme = 1
                        ColorRotation = 1
                    Else
                        ' Only the first character is taken as the scheme, so the scheme is
                        ' limited to a single digit.
                        ColorScheme = CInt(Mid(TW, 1, 1))
                        ColorRotation = CInt(Mid(TW, 2, 1))
                        If Len(TW) > 2 Then
                            BtSaveColors.Tag = Mid(TW, 3)
                        End If
                    End If
                End If
                LbScheme.Content = CStr(ColorScheme) & CStr(ColorRotation)
                LbScheme.Tag = CStr(ColorScheme) & CStr(ColorRotation)

                Fail = 9
                ' Nine group flags start at position 29. Only flags 1, 2, 3, 7 and 8 drive
                ' checkboxes here, but all nine are kept in CallGroups and saved back unchanged.
                CallGroups = Mid(TS, 29, 9)
                ChkMS.IsChecked = Mid(CallGroups, 1, 1)
                ChkPLUS.IsChecked = Mid(CallGroups, 2, 1)
                AdvanceCallsCheckBox.IsChecked = Mid(CallGroups, 3, 1)
                ChkExtra.IsChecked = Mid(CallGroups, 7, 1)
                ChkCustom.IsChecked = Mid(CallGroups, 8, 1)

                MainMode = CInt(Mid(TS, 38, 1))
                ' Position 39 picks one of four option buttons. The save branch writes the digit
                ' of whichever of them is checked.
                Select Case CInt(Mid(TS, 39, 1))
                    Case 0 : OptName.IsChecked = True
                    Case 1 : OptKey.IsChecked = True
                    Case 2 : OptKeyName.IsChecked = True
                    Case 3 : OptVoiceCmd.IsChecked = True
                End Select

                ChkSmart.IsChecked = Mid(TS, 40, 1)

                Fail = 10 'these are the AUDIO settings
                ChkVoiceOn.IsChecked = Mid(TS, 41, 1)
                If ChkVoiceOn.IsChecked = True Then
                    LbEditVoice.IsEnabled = True
                Else
                    LbEditVoice.IsEnabled = False
                End If

                VoiceMode(Mid(TS, 41, 1)) 'restores previous mode

                ChkBeepOn.IsChecked = Mid(TS, 43, 1)
                ' Position 42 holds a sum: 1 means speak on enter and 2 means speak on play, so 3
                ' sets both and 0 sets neither.
                N1 = Mid(TS, 42, 1)
                If N1 = 1 Or N1 = 3 Then
                    ChkSpeakEnter.IsChecked = True
                Else
                    ChkSpeakEnter.IsChecked = False
                End If
                If N1 = 2 Or N1 = 3 Then
                    ChkSpeakPlay.IsChecked = True
                Else
                    ChkSpeakPlay.IsChecked = False
                End If
                ' The startup phrase is spoken only when beeps are on and at least one speech
                ' option is set. The version number comes from the second and third characters of
                ' Version.
                If ChkBeepOn.IsChecked And N1 > 0 Then
                    Synthesizer.SpeakAsync("Starting Dorbevio Version Two Point " & CStr(CInt(Mid(Version, 2, 2))))
                End If
                Fail = 11
                Select Case Mid(TS, 44, 1) 'routines prompt
                    Case "0"
                        BtRoutPrompt.Tag = ""
                        BtRoutPrompt.Source = ImgBlank.Source
                    Case "1"
                        BtRoutPrompt.Tag = "Yes"
                        BtRoutPrompt.Source = ImgCheck.Source
                End Select

                ' FloorMode digits combine flags. Any value above 1 checks external, 1, 3 and 5
                ' check 3D, and 3 and 4 also check external 3D. For example, 3 sets all three,
                ' while 2 sets only external.
                FloorMode = Mid(TS, 45, 1)
                If FloorMode > 1 Then
                    ChkExternal.IsChecked = True
                End If
                Select Case FloorMode
                    Case 1, 3, 5 : Opt3D.IsChecked = True
                    Case 2, 4
                End Select

                Select Case FloorMode
                    Case 3, 4
                        OptExt3D.IsChecked = True
                End Select

                ' "0" and "2" both mean checked. The save branch writes only "2" or "1".
                Select Case Mid(TS, 46, 1)
                    Case "0", "2"
                        ChkUpdate.IsChecked = True
                    Case "1"
                        ChkUpdate.IsChecked = False
                End Select

                Fail = 12
                ' Maps three states onto FlowOn: "0" or "2" gives flow with overflow (1), "3"
                ' gives flow without overflow (2), and "1" gives flow off (0), which also disables
                ' the overflow box.
                Select Case Mid(TS, 47, 1)
                    Case "0", "2"
                        ChkFlow.IsChecked = True
                        ChkOverflow.IsEnabled = True
                        ChkOverflow.IsChecked = True
                        FlowOn = 1
                        FlowLab.Visibility = System.Windows.Visibility.Visible
                    Case "3"
                        ChkFlow.IsChecked = True
                        ChkOverflow.IsChecked = False
                        ChkOverflow.IsEnabled = True
                        FlowOn = 2
                        FlowLab.Visibility = System.Windows.Visibility.Visible
                    Case "1"
                        ChkFlow.IsChecked = False
                        ChkOverflow.IsChecked = False
                        ChkOverflow.IsEnabled = False
                        FlowOn = 0
                        FlowLab.Visibility = System.Windows.Visibility.Hidden
                End Select

                Fail = 13
                If Mid(TS, 48, 1) = "1" Then
                    ChkLong.IsChecked = True
                Else
                    ChkLong.IsChecked = False
                End If

                ' "0" and "1" both mean normal direction, and "2" means reversed, matching the 1
                ' and 2 written on save.
                Select Case CInt(Mid(TS, 50, 1)) 'clockwise or counterclockwise
                    Case 0, 1 : ChkReverse.IsChecked = False
                    Case 2 : ChkReverse.IsChecked = True
                End Select

                'Load old call program
                'This must come last because of the AF - PNP correction adjustment
                If Mid(TS, 66, 1) = "1" Then
                    ChkOldProg.IsChecked = True
                Else
                    ChkOldProg.IsChecked = False
                End If

                ' Loops until a name passes the checks and is confirmed, or until the user
                ' declines to retry, in which case End stops the whole program.
                Do
                    Fail = 14
                    ' The user name occupies positions 51 to 65. A trimmed name shorter than three
                    ' characters, or a "9" in its first position, counts as no name.
                    If Len(Trim(Mid(TS, 51, 15))) < 3 Or Mid(TS, 51, 1) = "9" Then
                        Msg = "Please enter a user name (3 to 15 letters) of your choice."
                        Msg += vbCrLf & vbCrLf & "This name will be used to identify your saved or exported material."
                        Messenger.TxtMInput.MaxLength = 15
                        CallMessage(1, 34, 6, "User Settings", "")
                        ' After the input dialog, Msg holds the entered text. Text that is too
                        ' short, too long or entirely numeric is rejected.
                        If Len(Trim(Msg)) < 3 Or Len(Trim(Msg)) > 15 Or IsNumeric(Trim(Msg)) Then
                            Msg = "A user name of your choice (3 to 15 letters) must be entered for Dorbevio to continue."
                            Msg += vbCrLf & vbCrLf & "Retry?"
                            CallMessage(2, 12, 4, "User Settings", "")
                            ' Reply code 4 asks again; any other reply ends the application.
                            If MsgCode = 4 Then
                                Continue Do
                            Else
                                End
                            End If
                        End If
                        TW = UCase(Trim(Msg))
                        Msg = "You have selected " & TW & " as your Dorbevio user name."
                        Msg += vbCrLf & vbCrLf & "Confirm?"
                        CallMessage(2, 12, 4, "User Settings", "")
                        ' Reply code 3 to the confirmation discards the name and prompts again.
                        If MsgCode = 3 Then
                            Continue Do
                        End If
                        ' The name is padded to exactly 15 characters so positions 66 onward keep
                        ' their place. It is stored both in the settings string and on its own in
                        ' row 2.
                        Mid(TS, 51, 15) = TW.PadRight(15)
                        DS.Tables("Options").Rows(0).Item(1) = TS
                        DS.Tables("Options").Rows(2).Item(1) = TW
                        OLA.Update(DS, "Options")
                    End If
                    Exit Do
                Loop

                ' Shows the stored name only when the string reaches position 51 and does not hold
                ' the "9" marker there.
                If Len(TS) > 50 And Mid(TS, 51, 1) <> "9" Then
                    LbInfUser.Content = UCase(Trim(Mid(TS, 51, 15)))
                End If

                IsLoad = False

            Case 1
                Msg1 = "Error saving User Settings."
                Fail = 30
                DS.Tables("Options").Rows(4).Item(1) = LbMyCalls.Content.ToString
                Fail = 31
                DS.Tables("Options").Rows(5).Item(1) = LbMyForms.Content.ToString
                Fail = 32
                DS.Tables("Options").Rows(3).Item(2) = CInt(SpkSlider.Value)
                If ComSpkVoice.SelectedIndex > -1 Then
                    DS.Tables("Options").Rows(3).Item(1) = ComSpkVoice.Items.Item(ComSpkVoice.SelectedIndex).ToString
                End If

                Fail = 33
                ' Geometry is kept from the last normal-size session, so a maximized window does
                ' not overwrite the stored size and position.
                If Me.WindowState <> WindowState.Maximized Then
                    ' Each field is formatted to four characters, for example a scale of 1.25
                    ' gives "1.25" and a left of 120 gives "0120", matching the widths the read
                    ' branch parses.
                    Mid(TS, 1, 4) = Format(Scale, "0.00")
                    Mid(TS, 5, 4) = Format(CInt(Me.Height), "0000")
                    Mid(TS, 9, 4) = Format(CInt(Me.Left), "0000")
                    Mid(TS, 13, 4) = Format(CInt(Me.Top), "0000")
                End If

                Fail = 34
                ' Later sections all replace characters in place, so each value must be formatted
                ' to the width the read branch expects.
                Mid(TS, 17, 1) = Format(LayoutMode, "0") 'call main layout mode
                Mid(TS, 18, 3) = Format(Int(SpeedScroll.Value), "000") ' speed
                Mid(TS, 21, 1) = ToHelpWindow("GetCheck", 0, "") ' gets information help window on/off
                Mid(TS, 22, 1) = Format(DView, "0") ' enter calls regulated view
                Mid(TS, 23, 1) = Convert.ToInt32(ChkColNumbers.IsChecked) ' columns
                Mid(TS, 24, 1) = Convert.ToInt32(ChkColGray.IsChecked)
                Mid(TS, 25, 1) = Convert.ToInt32(ChkColBW.IsChecked)
                Mid(TS, 26, 1) = Convert.ToInt32(ChkColMark.IsChecked)
                Mid(TS, 27, 1) = Convert.ToInt32(ChkIterate.IsChecked)
                Mid(TS, 28, 1) = Format(ColorScheme, "0")
                Fail = 35
                ' Rebuilds row 1 in the same form the read branch splits: scheme digit, rotation
                ' digit, then the custom colour text.
                DS.Tables("Options").Rows(1).Item(1) = Mid(LbScheme.Tag.ToString, 1, 1) & Mid(LbScheme.Tag.ToString, 2, 1) & BtSaveColors.Tag.ToString

                ' The scheme is also written into position 28, but the read branch takes the
                ' scheme from row 1.
                Mid(TS, 29, 9) = CallGroups
                Mid(TS, 38, 1) = MainMode 'sequence is NEW MODE, AUTO, DRILL (POSSIBLY OLD?)
                If OptName.IsChecked Then Mid(TS, 39, 1) = "0"
                If OptKey.IsChecked Then Mid(TS, 39, 1) = "1"
                If OptKeyName.IsChecked Then Mid(TS, 39, 1) = "2"
                If OptVoiceCmd.IsChecked Then Mid(TS, 39, 1) = "3"
                Mid(TS, 40, 1) = Convert.ToInt32(ChkSmart.IsChecked)

                Mid(TS, 41, 1) = Convert.ToInt32(ChkVoiceOn.IsChecked)
                Fail = 36  ' these are the AUDIO settings
                ' Encodes the two speech checkboxes as the 0 to 3 sum decoded on load; for
                ' example, play only gives 2.
                N1 = 0
                If ChkSpeakEnter.IsChecked Then N1 += 1
                If ChkSpeakPlay.IsChecked Then N1 += 2
                Mid(TS, 42, 1) = N1
                Mid(TS, 43, 1) = Convert.ToInt32(ChkBeepOn.IsChecked) '= All beep
                Fail = 37
                Select Case BtRoutPrompt.Tag.ToString
                    Case ""
                        Mid(TS, 44, 1) = "0"
                    Case "Yes"
                        Mid(TS, 44, 1) = "1"
                End Select

                Fail = 38
                Mid(TS, 45, 1) = FloorMode

                If ChkUpdate.IsChecked Then
                    Mid(TS, 46, 1) = "2"
                Else
                    Mid(TS, 46, 1) = "1"
                End If

                ' Writes "1" for flow off, "2" for flow with overflow and "3" for flow without
                ' overflow, the three states the read branch decodes.
                If ChkFlow.IsChecked = False Then
                    Mid(TS, 47, 1) = "1"
                Else
                    If ChkOverflow.IsChecked = True Then
                        Mid(TS, 47, 1) = "2"
                    Else
                        Mid(TS, 47, 1) = "3"
                    End If
                End If
                If ChkLong.IsChecked Then
                    Mid(TS, 48, 1) = "1"
                Else
                    Mid(TS, 48, 1) = "0"
                End If

                If SplitOn Then
                    Mid(TS, 49, 1) = "1"
                Else
                    Mid(TS, 49, 1) = "0"
                End If

                ' Writes "1" or "2", which the read branch maps back to unchecked and checked.
                If ChkReverse.IsChecked Then
                    Mid(TS, 50, 1) = "2"
                Else
                    Mid(TS, 50, 1) = "1"
                End If

                If ChkOldProg.IsChecked = True Then
                    Mid(TS, 66, 1) = "1"
                Else
                    Mid(TS, 66, 1) = "0"
                End If

                'prepares AutoCaller settings for saving
                TX = "000000000000000"
                ' Every position starts as "0" and only checked options become "1", giving a
                ' string the read loop can decode position by position.
                If AutoModOp.IsChecked Then Mid(TX, 1, 1) = "1"
                If AutoModUp.IsChecked Then Mid(TX, 2, 1) = "1"
                If AutoModGo.IsChecked Then Mid(TX, 3, 1) = "1"
                If AutoModOut.IsChecked Then Mid(TX, 4, 1) = "1"
                If AutoModSamp.IsChecked Then Mid(TX, 5, 1) = "1"
                If AutoOptNo.IsChecked Then Mid(TX, 6, 1) = "1"
                If AutoOptOnly.IsChecked Then Mid(TX, 7, 1) = "1"
                If AutoOptSel.IsChecked Then Mid(TX, 8, 1) = "1"
                If AutoModFlow.IsChecked Then Mid(TX, 9, 1) = "1"
                ' The count is formatted to two digits, for example 7 becomes "07", to fill
                ' positions 10 and 11 exactly.
                Mid(TX, 10, 2) = Format(CInt(AutoNumLab.Content), "00")
                If AutoModCust.IsChecked Then Mid(TX, 12, 1) = "1"
                If AutoOptStandard.IsChecked Then Mid(TX, 13, 1) = "1"
                If AutoLessPlus.IsChecked Then Mid(TX, 14, 1) = "1"
                If AutoLessA.IsChecked Then Mid(TX, 15, 1) = "1"

                'prepares PrefList for saving
                TM = ""
                If PrefList.Items.Count > 0 Then
                    For N1 = 0 To PrefList.Items.Count - 1
                        ' Each ID is written as three digits and a space, for example 5 and 12
                        ' give "005 012 ", the form the read loop steps through four characters at
                        ' a time.
                        TM += Format(CType(PrefList.Items.Item(N1), ListItem).ListItemID, "000") & " "
                    Next
                End If

            ' Replaces positions 1 to 50 with the defaults but keeps the stored user name and
            ' everything after it, including the old-program flag.
            Case 2 'configures new user settings
                Fail = 50
                TS = Mid(Fv, 1, 50) & Mid(TS, 51)

        End Select

        ' Mode 2 also reaches this point with TM still empty, so it clears the PrefList row, while
        ' the AutoCaller row is written only in mode 1.
        If Mode > 0 Then
            'writes the user data to Options table
            'to update all data from here down when additions are subsequently made to the table
            Fail = 99
            If Mode = 1 Then DS.Tables("Options").Rows(6).Item(1) = TX
            DS.Tables("Options").Rows(7).Item(1) = TM
            DS.Tables("Options").Rows(0).Item(1) = TS
            ' A single Update writes every changed row back through the commands built from the
            ' SELECT.
            OLA.Update(DS, "Options")
        End If
        Exit Sub

' Msg1 names the section being processed and Fail the last checkpoint. For example, "Error saving
' User Settings." with Code 38 places the failure in the floor or flow part of the save.
ER1:    Msg = Msg1 & vbCrLf & vbCrLf & "Code " & CStr(Fail)
        CallMessage(3, 2, 2, "User Settings", "")
        ' Execution continues with the statement after the one that failed, so the rest of the
        ' settings are still processed.
        Resume Next
    End Sub

End Class
