Imports System.Windows
Imports System.Windows.Media

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Both check handlers run the same three steps. The call array is reloaded before OldProgOnOff
    ''' relabels the headings. In layout mode 2, LastListCalls is cleared first so the value stored
    ''' by the previous listing does not carry into the new ListCalls(0) call.
    ''' </summary>
    Private Sub ChkOldProg_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ChkOldProg.Checked
        LoadCallArray()
        OldProgOnOff()
        If LayoutMode = 2 Then
            LastListCalls = ""
            ListCalls(0)
        End If
    End Sub

    ''' <summary>
    ''' Unchecking needs the same reload and relabel as checking, because OldProgOnOff reads the new
    ''' IsChecked state.
    ''' </summary>
    Private Sub ChkOldProg_Unchecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ChkOldProg.Unchecked
        LoadCallArray()
        OldProgOnOff()
        If LayoutMode = 2 Then
            LastListCalls = ""
            ListCalls(0)
        End If
    End Sub

    ''' <summary>
    ''' Both shadow grids are hidden first, so at most one is visible afterward. Which one depends
    ''' on this checkbox and a companion box: AdvanceCallsCheckBox when checked, ChkPLUS when
    ''' unchecked. IsChecked is nullable, so an indeterminate state matches neither Case, which
    ''' leaves both shadows hidden and the labels unchanged.
    ''' </summary>
    Private Sub OldProgOnOff()
        On Error Resume Next
        GrdShadowMS.Visibility = Visibility.Hidden
        GrdShadowPLUS.Visibility = Visibility.Hidden
        Select Case ChkOldProg.IsChecked
            Case True
                LbPlus1.Content = ""
                LbPlus2.Content = "PLUS"
                LbPlus3.Content = "A1"
                If AdvanceCallsCheckBox.IsChecked = False Then GrdShadowPLUS.Visibility = Visibility.Visible
            Case False
                LbPlus1.Content = "PLUS 1"
                LbPlus2.Content = "PLUS 2"
                LbPlus3.Content = "PLUS 3"
                If ChkPLUS.IsChecked = False Then GrdShadowMS.Visibility = Visibility.Visible
        End Select
    End Sub

    ''' <summary>
    ''' The method reads option rows, decodes the stored license code and checks it against the
    ''' registry copy, the machine code and an optional activation key. It then reduces the outcome
    ''' to a ReturnCode, shows messages, sets Licensed and the INFO panels, and finally re-encodes
    ''' the fields and writes them back. Rows are read by position (3, 4, 5), so the indices depend
    ''' on exactly which of the selected OptIDs exist; a missing or extra row shifts which option
    ''' each index reads.
    ''' </summary>
    Public Sub GetLicense(ByVal SetNewCode As Boolean, ByVal ActKey As String)
        Dim i As Integer, MCodeRCode As String = "", AvariaCode As String = ""
        Dim ds As New DataSet
        Dim Key1 As String = "", ARCode As String = "", ACode As String = "", RCode As String = "", SerialNo As String = "", SndStr As String
        Dim RentEnd As Date, TimeOut As Boolean = False, Key1found As Boolean = False
        Dim JsrDateStr As String, TimeOutCode As String = "X", szTempRentStarted As String = "", szTempRentEnd As String = "", szTempJSR As String = "", ACodeFound As Boolean = False
        Dim mCode As Integer, RndCode As Integer, SerialCode As Integer, ModCode As Integer, MonCount As Integer, DaysCount As Integer
        Dim CheckCode As String = ""
        Dim DateStarted As Date, DateEnd As Date, DateLast As Date
        Dim ReturnCode As Integer = 0, DlgRslt As String, AdpP As OleDb.OleDbDataAdapter, Cmd As OleDb.OleDbCommandBuilder
        Dim ResetID As Boolean = False, AddedKeyFailed As Boolean = False

        ' i records the current step. ErrMsg logs "Error " & i, paints BtInfoClose's border red
        ' and resumes at the following statement, so a failing step does not end the method.
        On Error GoTo ErrMsg

        TestItem("License")

        Licensed = 0

        i = 1
        SndStr = "SELECT OptID, Text, Value from Options WHERE OptID<4 OR OptID=17 OR OptID=20 OR OptID=21 ORDER BY OptID ASC;"

        AdpP = New OleDb.OleDbDataAdapter(SndStr, Connection)
        AdpP.Fill(ds, "Options")

        Cmd = New OleDb.OleDbCommandBuilder(AdpP)
        Cmd.QuotePrefix = "["
        Cmd.QuoteSuffix = "]"

        ' Errors are ignored around the date check, so a missing row 5 just skips these lines.
        On Error Resume Next

        ' Row 5 holds the last-seen date, with VerDate used when it is empty. If more than 180
        ' days have passed since then, SquForm becomes 2 and the date is reset to today; for
        ' example, a date 200 days back gives SquForm = 2. The change is only saved by the later
        ' AdpP.Update.
        If IsNothing(ds.Tables("Options").Rows(5).Item(1)) Or ds.Tables("Options").Rows(5).Item(1).ToString = "" Then
            ds.Tables("Options").Rows(5).Item(1) = VerDate
            DateLast = VerDate
        Else
            DateLast = ds.Tables("Options").Rows(5).Item(1).ToString
        End If
        If DateDiff(DateInterval.Day, DateLast, Today) > 180 Then
            SquForm = 2
            ds.Tables("Options").Rows(5).Item(1) = Format(Today, "MM/dd/yyyy")
        End If

        On Error GoTo ErrMsg
        i = 2

        ' A new-code request skips all checks and lands in the outcome switch with ReturnCode 1,
        ' which issues a fresh ACode.
        If SetNewCode Then
            ReturnCode = 1
            GoTo NewCode
        End If

        ' Version is shown as hundreds-dot-remainder without padding: 312 gives "3.12", while 305
        ' gives "3.5".
        LbInfVersion.Content = Int(Version / 100) & "." & Version - (Int(Version / 100) * 100)

        BoxInfApp.Text = My.Application.Info.DirectoryPath & "\" & Connection.DataSource
        LbInfYear.Content = VerDate

        ' Row 4 must hold the encrypted code at exactly 26 characters. Any other value leads to
        ' ReturnCode 1 and regeneration.
        MCodeRCode = ds.Tables("Options").Rows(4).Item(1).ToString
        If MCodeRCode = "" Or Not Len(MCodeRCode) = 26 Then
            ReturnCode = 1
            GoTo NewCode
        Else
            ACode = ds.Tables("Options").Rows(3).Item(1).ToString
            TestItem("ACode: " & ACode)
            i = 3
            MCodeRCode = EncryptCode(MCodeRCode, False)
            TestItem("BCode: " & MCodeRCode)

            ' The decoded string's first 22 characters split into fixed-width digit fields:
            ' 4+4+4+4+2+4. This is the same layout the Format calls at the end write back.
            mCode = Mid(MCodeRCode, 1, 4)
            RndCode = Mid(MCodeRCode, 5, 4)
            SerialCode = Mid(MCodeRCode, 9, 4)
            ModCode = Mid(MCodeRCode, 13, 4)
            MonCount = Mid(MCodeRCode, 17, 2)
            DaysCount = Mid(MCodeRCode, 19, 4)

            ' The registry copy is used only when it is 26 characters long; anything else counts
            ' as absent. Later, its first 12 characters (mCode, RndCode and SerialCode) are
            ' compared with the stored code.
            JsrDateStr = GetSetting("vbapp", "vbcd", "wfuser", "")
            If Not JsrDateStr = "" And Len(JsrDateStr) = 26 Then
                JsrDateStr = EncryptCode(JsrDateStr, False)
            Else
                JsrDateStr = ""
            End If

            TestItem("RCode: " & MCodeRCode)

            ' An 18-character key overwrites SerialCode, ModCode and MonCount with its characters
            ' 9–18, using the stored-code layout. Its first 8 characters must equal mCode and
            ' RndCode, and so must the registry copy's.
            If Not ActKey = "" And Len(ActKey) = 18 Then
                i = 4
                SerialCode = Mid(ActKey, 9, 4)
                ModCode = Mid(ActKey, 13, 4)
                MonCount = Mid(ActKey, 17, 2)

                ' Serial 5000 reads ModCode as a day offset from the base date. A result within
                ' five days of today, either way, jumps past the matching checks.
                If SerialCode = 5000 Then
                    DateStarted = DateAdd(DateInterval.Day, ModCode, CDate("12/31/2016"))
                    If Math.Abs(CInt(DateDiff(DateInterval.Day, Today, DateStarted))) < 6 Then
                        TestItem("Override Activation")
                        GoTo KeyOK
                    End If
                End If

                If JsrDateStr = "" Then
                    AddedKeyFailed = True
                    TestItem("KeyFailed no RCode")
                    GoTo KeyFail
                End If

                If Not mCode = GetMCode() Or Not mCode = CInt(Mid(ActKey, 1, 4)) Or Not mCode = CInt(Mid(JsrDateStr, 1, 4)) Then
                    ActKey = ""
                    AddedKeyFailed = True
                    TestItem("KeyFailed at MCode")
                    GoTo KeyFail
                End If

                If Not RndCode = CInt(Mid(ActKey, 5, 4)) Or Not RndCode = CInt(Mid(JsrDateStr, 5, 4)) Then
                    AddedKeyFailed = True
                    TestItem("KeyFailed at RndCode")
                    GoTo KeyFail
                End If

' Success falls through into KeyFail. AddedKeyFailed is still False there, so only the success
' message is shown.
KeyOK:
                i = 5

                Msg = "OK"
                Msg = Msg & vbCrLf & vbCrLf & "Activation key has been applied. See details in INFO panel."
                CallMessage(1, 2, 2, "Activation Completed", "")
                i = 6

KeyFail:
                If AddedKeyFailed Then
                    Msg = "Invalid activation key. Please check entry in INFO panel"
                    CallMessage(3, 2, 2, "Activation Failed", "")
                End If
            End If

            ' All three dates count days from the same base date. RentEnd adds CInt(MonCount*30.5)
            ' days, where CInt rounds half to even: MonCount 1 gives 30 days, 3 gives 92 and 12
            ' gives 366.
            i = 7
            DateStarted = DateAdd(DateInterval.Day, ModCode, CDate("12/31/2016"))
            RentEnd = DateAdd(DateInterval.Day, CInt(MonCount * 30.5), DateStarted)
            DateEnd = DateAdd(DateInterval.Day, DaysCount, CDate("12/31/2016"))

            LbInfStart.Content = Format(DateStarted, "MM/dd/yyyy")
            LbInfEnd.Content = Format(RentEnd, "MM/dd/yyyy")
            LbInfLast.Content = Format(DateEnd, "MM/dd/yyyy")

            ' This field pattern marks a try-out code, and its registry copy is removed. A
            ' non-empty CheckDates result means it has expired (13). Otherwise the user is asked,
            ' and answer 4 gives ReturnCode 2.
            i = 8
            If mCode = 9996 And RndCode < 1000 And SerialCode > 9000 And _
              (DateStarted = DateEnd) Then
                DeleteSetting("vbapp", "vbcd", "wfuser")

                TimeOutCode = CheckDates(DateStarted, RentEnd, DateEnd)

                If Not TimeOutCode = "" Then
                    ReturnCode = 13
                Else
                    Msg = "Dorbevio Try-Out will be activated on this device."
                    Msg = Msg & vbCrLf & "Valid until " & Format(CDate(RentEnd), "MM/dd/yyyy")
                    Msg = Msg & vbCrLf & vbCrLf & "Continue?"
                    CallMessage(2, 12, 4, "Check License", "")
                    If MsgCode = 4 Then
                        ReturnCode = 2
                    Else
                        ReturnCode = 0
                    End If

                End If

                GoTo LicenseChecked
            End If

            ' Serial above 9000 with zero ModCode and MonCount is the unactivated code written by
            ' case 1. It is accepted only when the registry copy and ACode match, in which case
            ' the activation panel is shown; otherwise the result is 15.
            i = 9
            If SerialCode > 9000 And ModCode = 0 And MonCount = 0 Then
                If JsrDateStr = "" Or Not (Mid(JsrDateStr, 1, 12) = Mid(MCodeRCode, 1, 12)) Or ACode = "" Then
                    ReturnCode = 15
                    GoTo LicenseChecked
                Else
                    BoxACode.Text = ds.Tables("Options").Rows(3).Item(1).ToString
                    GrdInfActivate.Visibility = Windows.Visibility.Visible
                    GrdInfo.Visibility = Windows.Visibility.Hidden
                    ReturnCode = 0
                End If
                GoTo LicenseChecked
            End If

            i = 10
            ' With an empty registry copy, Mid returns "", so this comparison fails and gives 15.
            If Not mCode = GetMCode() Or Not (Mid(JsrDateStr, 1, 12) = Mid(MCodeRCode, 1, 12)) Then
                ReturnCode = 15
                GoTo LicenseChecked
            End If

            ' A MonCount of 61 or more is treated as unlimited ("Forever"). Lower values go
            ' through the expiry checks.
            If MonCount < 61 Then
                TimeOutCode = CheckDates(DateStarted, RentEnd, DateEnd)

                If Not TimeOutCode = "" Then
                    ReturnCode = 13
                    GoTo LicenseChecked
                End If

                ' DaysCount is reused here as the number of days left until RentEnd. Fewer than 22
                ' gives warning 17, unless the last-seen date is today. For example, RentEnd 10
                ' days ahead with last-seen yesterday gives "expires in 10 days", after which the
                ' result becomes 3.
                DaysCount = DateDiff(DateInterval.Day, Today, RentEnd)
                If DaysCount < 22 And Not DateEnd = Today Then
                    ReturnCode = 17
                    GoTo LicenseChecked
                End If

                BoxInfRenewalCode.Text = ACode
                BoxInfRenewalText.Visibility = Windows.Visibility.Visible
                BoxInfRenewalCode.Visibility = Windows.Visibility.Visible

                ReturnCode = 3
                GoTo LicenseChecked
            End If

            LbInfEnd.Content = "Forever"
            BoxInfRenewalText.Visibility = Windows.Visibility.Hidden
            BoxInfRenewalCode.Visibility = Windows.Visibility.Hidden
            ReturnCode = 3

        End If

LicenseChecked:
' The first Select turns message outcomes into final ones: 13 becomes 1 or 0 depending on the
' answer, 15 becomes 0 after ResetID is decided, and 17 becomes 3.
NewCode:
        i = 11
        TestItem("Starting " & ReturnCode)
        Select Case ReturnCode
            Case 11
                Msg = "The license for this installation has expired (Code " & TimeOutCode & "). Please check dates in "
                Msg = Msg & vbCrLf & "INFO panel.If the clock in your computer is not set to the actual date of "
                Msg = Msg & "the year, please correct before you start Dorbevio again."
                CallMessage(3, 2, 2, "Check License", "")
                ReturnCode = 0
            Case 13
                Msg = "The Try-Out has expired (Code " & TimeOutCode & "). Check dates in 'INFO' panel. "
                Msg = Msg & "If the clock in your computer is not set to the actual date of "
                Msg = Msg & "the year, please correct before you start Dorbevio again."
                Msg = Msg & vbCrLf & "Do you want to obtain a code for paid activation?"
                CallMessage(2, 12, 3, "Check License", "")
                If MsgCode = 4 Then
                    ReturnCode = 1
                    GrdInfo.Visibility = Windows.Visibility.Visible
                Else
                    ReturnCode = 0
                    GrdInfActivate.Visibility = Windows.Visibility.Hidden
                    GrdInfActivate.Visibility = Windows.Visibility.Hidden
                    GrdInfo.Visibility = Windows.Visibility.Hidden
                End If
            Case 15
                Msg = "The license information could not be verified. Please close Dorbevio and start again. If the problem persists, "
                Msg = Msg & "check entries in 'INFO' panel. Make sure, the clock in your computer is set to the actual date."
                CallMessage(3, 2, 2, "Check License", "")

                ' ResetID is set when "wfid" is missing, not numeric, or different from RndCode.
                ' When set, it blocks the registry writes at the end.
                Key1 = GetSetting("vbapp", "vbcd", "wfid", "")

                If Key1 = "" Or Not IsNumeric(Key1) Then
                    ResetID = True
                Else
                    If Not RndCode = CInt(Key1) Then ResetID = True Else ResetID = False
                End If
                ReturnCode = 0
                GrdInfActivate.Visibility = Windows.Visibility.Hidden
                GrdInfActivate.Visibility = Windows.Visibility.Hidden
                GrdInfo.Visibility = Windows.Visibility.Visible
            Case 17
                Msg = "The license for this installation expires in " & DaysCount & " days. Please check dates in "
                Msg = Msg & vbCrLf & "INFO panel. If the clock in your computer is not set to the actual date of "
                Msg = Msg & "the year, please correct before you start Dorbevio again."
                CallMessage(1, 2, 2, "Check License", "")
                ReturnCode = 3
        End Select

        ' Final outcomes: 0 is unlicensed, 1 issues a new code, 2 starts a try-out, and 3 is
        ' licensed (level 1 when SerialCode is above 9000, otherwise 2).
        Select Case ReturnCode
            Case 0
                i = 12
                Licensed = 0
                LbInfStart.Content = ""
                LbInfEnd.Content = ""
            Case 1
                i = 13
                Licensed = 0

                ' If "wfid" is empty, assigning it to an Integer raises an error. The handler
                ' resumes and RndCode stays 0, so the random branch runs. That branch gives
                ' 1000–8998, because Floor(7999*Rnd()) ranges from 0 to 7998.
                DeleteSetting("vbapp", "vbcd", "wfuser")
                mCode = GetMCode()
                RndCode = 0
                RndCode = GetSetting("vbapp", "vbcd", "wfid", "")

                If RndCode < 1112 Or RndCode > 8999 Then
                    Randomize()
                    RndCode = Math.Floor(7999 * Rnd()) + 1000
                End If

                ' The ACode is stored only when "X" plus NewACode is 10 characters long. Serial
                ' 9001–9998 with ModCode and MonCount at 0 forms the unactivated pattern that step
                ' 9 recognises.
                ACode = "X" & NewACode(mCode, RndCode)

                If Len(ACode) = 10 Then
                    ds.Tables("Options").Rows(3).Item(1) = ACode
                    AdpP.Update(ds, "Options")

                    SerialCode = Math.Floor(998 * Rnd()) + 9001
                    ModCode = 0
                    MonCount = 0

                    BoxACode.Text = ACode
                    LbInfStart.Content = ""
                    LbInfEnd.Content = ""
                    LbInfLast.Content = Format(Today, "MM/dd/yyyy")

                    GrdInfActivate.Visibility = Windows.Visibility.Visible
                    GrdInfLicensed.Visibility = Windows.Visibility.Hidden
                    GrdInfo.Visibility = Windows.Visibility.Visible

                End If
            Case 2
                Licensed = 1
                i = 14
                mCode = GetMCode()
                RndCode = 0
                RndCode = GetSetting("vbapp", "vbcd", "wfid", "")

                If RndCode < 1112 Or RndCode > 8999 Then
                    Randomize()
                    RndCode = Math.Floor(7999 * Rnd()) + 1000
                End If

                ' The try-out case stores the new ACode without a length check and keeps the
                ' decoded serial and date fields.
                ACode = "X" & NewACode(mCode, RndCode)
                ds.Tables("Options").Rows(3).Item(1) = ACode
                AdpP.Update(ds, "Options")

                BoxACode.Text = ACode
                BoxInfRenewalCode.Text = ACode

                GrdInfActivate.Visibility = Windows.Visibility.Hidden
                GrdInfLicensed.Visibility = Windows.Visibility.Visible
                GrdInfo.Visibility = Windows.Visibility.Visible
            Case 3
                i = 15

                If SerialCode > 9000 Then
                    Licensed = 1
                Else
                    Licensed = 2
                End If

                BoxACode.Text = ACode
                BoxInfRenewalCode.Text = ACode

                GrdInfActivate.Visibility = Windows.Visibility.Hidden
                GrdInfLicensed.Visibility = Windows.Visibility.Visible
                GrdInfo.Visibility = Windows.Visibility.Hidden

        End Select

        i = 16
        LbInfSerial.Content = CStr(SerialCode)

        ' DaysCount is reset to days from the base date to today, so the stored last-seen date
        ' becomes today. Fields are zero-padded, so MonCount 3 is written as "03".
        DaysCount = DateDiff(DateInterval.Day, CDate("12/31/2016"), Today)

        MCodeRCode = Format(mCode, "0000") & Format(RndCode, "0000") & Format(SerialCode, "0000") & _
                     Format(ModCode, "0000") & Format(MonCount, "00") & Format(DaysCount, "0000")

        MCodeRCode = EncryptCode(MCodeRCode, True)
        ds.Tables("Options").Rows(4).Item(1) = MCodeRCode

        AdpP.Update(ds, "Options")

        ' "wfid" is overwritten only when its value lies outside 1112–8999.
        If Not ResetID Then
            i = 17

            SaveSetting("vbapp", "vbcd", "wfuser", MCodeRCode)

            Key1 = ""
            Key1 = GetSetting("vbapp", "vbcd", "wfid", "")

            If CInt(Key1) < 1112 Or CInt(Key1) > 8999 Then
                SaveSetting("vbapp", "vbcd", "wfid", RndCode)
            End If
        End If

        ' A rejected key stays in BoxKey so the user can correct it.
        If Not AddedKeyFailed Then BoxKey.Text = ""

        Exit Sub

' Errors before step 1 jump here too. In every case the method carries on at the next statement
' rather than exiting.
ErrMsg:
        TestItem("Error " & i)
        BtInfoClose.BorderBrush = Brushes.Red
        Resume Next
    End Sub

    ''' <summary>
    ''' Opens the purchase page in the default browser; a failure to launch is ignored.
    ''' </summary>
    Private Sub BoxACode_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles BoxACode.MouseDoubleClick
        On Error Resume Next
        Process.Start("http://www.shop-portal.example/purchase.html")
    End Sub

    Private Sub BoxInfRenewalCode_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles BoxInfRenewalCode.MouseDoubleClick
        On Error Resume Next
        Process.Start("http://www.shop-portal.example/purchase.html")
    End Sub

    ''' <summary>
    ''' Forces the new-code branch of GetLicense.
    ''' </summary>
    Private Sub BtInfGetCode_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles BtInfGetCode.Click
        On Error Resume Next
        GetLicense(True, "")
    End Sub

    Private Sub BtInfOK_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles InfoOkButton.Click
        On Error Resume Next
        BtInfOKClicked()
    End Sub

End Class
