' Watches the dance flow and shows its state in the window. FlowMacsCheck reads a dancer's macro
' string and turns it into a two-character direction code. FlowCtOver keeps a signed running count
' for each dancer slot and raises the overflow flag once a count passes 40. FlowMonitor and
' FlowSetLab copy status fields and a verdict colour into labels and the routine list. Clicking
' FlowLab copies FlowFrames into ExFrames and starts ExTimer to play them. Most routines use On
' Error Resume Next, so a bad substring or conversion does not stop them.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.Windows.Threading

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Allows FlowCtOver to fire FlowOverOn only once; a call to FlowCtOver with empty acts sets it
    ''' again, and firing clears it.
    ''' </summary>
    Private _flowOverArmed As Boolean


    ''' <summary>
    ''' Front=False scans FlowMacs1(i) from its end back to its start, and Front=True scans
    ''' FlowMacs2(i) forward. At each position, pref "" tries the F, B and S groups in that order,
    ''' "F*"/"FT" try only F, "B*" only B and "S*" only S. The first match wins, and "**" means
    ''' nothing matched.
    ''' </summary>
    Private Function FlowMacsCheck(ByVal Front As Boolean, _
                                   ByVal i As Integer, ByVal pref As String) As String

        ' i = Dancer index
        ' pref = Transition prefix

        Dim Stg As String
        Dim ScanFrom As Integer
        Dim j, ScanTo, ScanStep As Integer
        Dim MacStr As String = ""
        Dim Dancer As Integer

        Dancer = ExDancer(i)
        Stg = ""

        ' A failed CInt/CSng on a short or non-numeric field does not throw; execution continues
        ' with the following statement.
        On Error Resume Next

        Select Case Front

            Case = False
                MacStr = FlowMacs1(i)
                ScanFrom = Len(MacStr)
                ScanTo = 1
                ScanStep = -1

            Case True
                MacStr = FlowMacs2(i)
                ScanFrom = 1
                ScanTo = Len(MacStr)
                ScanStep = 1

        End Select

        For j = ScanFrom To ScanTo Step ScanStep

            Select Case pref

                Case = "", "F*", "FT"  ' F

                    Select Case Mid(MacStr, j, 1)
                        Case = "R"
                            ' The second character returned by ExMacroGetRBits must be "0" here,
                            ' while the B group needs "1".
                            Stg = ExMacroGetRBits(Mid(MacStr, j + 1, 1))
                            If Mid(Stg, 2, 1) = "0" Then    ' No Roll
                                ' The four digits at j+5 are compared with 500. Above 500, "FF" is
                                ' returned only for pref "", and only when bit 3 matches the scan
                                ' direction; otherwise scanning goes on. At 500 or below, the
                                ' character after the R code gives the sign.
                                If CInt(Mid(MacStr, j + 5, 4)) > 500 Then  ' Non trivial direction change
                                    If Front And Mid(Stg, 3, 1) = "0" Then   ' Roll Left
                                        If pref = "" Then Return "FF"
                                    End If
                                    If Not Front And Mid(Stg, 3, 1) = "1" Then   ' Roll Left
                                        If pref = "" Then Return "FF"
                                    End If
                                Else
                                    Return "F" & Mid(MacStr, j + 2, 1)
                                End If
                            End If

                        Case = "H"
                            ' Compares the six-character angle at j+6 with pi/2 radians. For
                            ' example, "1.2000" gives "F+" and "2.0000" gives "F-".
                            If CSng(Mid(MacStr, j + 6, 6)) < CSng(Math.PI / 2) Then
                                Return "F+"
                            Else
                                Return "F-"
                            End If

                        Case = "T"
                            Return "F" & Mid(MacStr, j + 1, 1)

                        Case = "C" ' compression direction
                            ' The sign is inverted, so "+" yields "F-".
                            If Mid(MacStr, j + 1, 1) = "+" Then
                                Return "F-"
                            Else
                                Return "F+"
                            End If
                    End Select

            End Select

            Select Case pref

                Case = "", "B*"  ' B
                    If Mid(MacStr, j, 1) = "R" Then
                        Stg = ExMacroGetRBits(Mid(MacStr, j + 1, 1))
                        If Mid(Stg, 2, 1) = "1" Then    ' No Roll
                            If CInt(Mid(MacStr, j + 5, 4)) > 500 Then  ' Non trivial direction change
                                If Front And Mid(Stg, 3, 1) = "0" Then   ' Roll Left
                                    If pref = "" Then Return "BB"
                                End If
                                If Not Front And Mid(Stg, 3, 1) = "1" Then   ' Roll Left
                                    If pref = "" Then Return "BB"
                                End If
                            Else
                                Return "B" & Mid(MacStr, j + 2, 1)
                            End If
                        End If
                    End If

            End Select

            Select Case pref

                Case = "", "S*"  ' S Copase

                    If Mid(MacStr, j, 1) = "L" Then

                        ' Only turns whose four-digit length is over 500 count; shorter ones are
                        ' skipped.
                        If CInt(Mid(MacStr, j + 1, 4)) > 500 Then  ' Turn length

                            Dim cosA As Single
                            Dim sinA As Single
                            ' Six characters from j+5 are read as an angle in radians through
                            ' implicit string conversion.
                            Dim a As Single = Mid(MacStr, j + 5, 6)

                            sinA = Math.Sin(a)
                            cosA = Math.Cos(a)

                            ' A sideways turn, where |sin| > 0.7 (roughly more than 0.775 rad off
                            ' the axis), returns S+ or S- whatever the sign of cos. Otherwise cos
                            ' picks forward (FF) or backward (BB), except under "S*". For example,
                            ' a=1.5708 gives "S+", a=0 gives "FF" and a=3.1416 gives "BB".
                            Select Case cosA

                                Case Is >= 0  ' Advance Front 

                                    Select Case sinA
                                        Case Is < -0.7F
                                            Return "S-"
                                        Case Is > 0.7F
                                            Return "S+"
                                        Case Else
                                            If pref <> "S*" Then Return "FF"
                                    End Select

                                Case Is < 0  ' Advance back 

                                    Select Case sinA
                                        Case Is < -0.7F
                                            Return "S-"
                                        Case Is > 0.7F
                                            Return "S+"
                                        Case Else
                                            If pref <> "S*" Then Return "BB"
                                    End Select

                            End Select

                        End If

                    End If

            End Select

        Next

        Return "**"

    End Function

    ''' <summary>
    ''' Does nothing unless FlowOn is 1. Empty acts only re-arms the flag. Otherwise each of the 4
    ''' positions whose acts character is 1, 5 or 6 updates the counter of the slot that ExDancer
    ''' maps it to.
    ''' </summary>
    Private Sub FlowCtOver(ByVal acts As String, ByVal ct As Integer)

        Dim Dancer, i As Integer

        If FlowOn <> 1 Then Exit Sub
        On Error Resume Next

        If acts = "" Then
            _flowOverArmed = True
            Exit Sub
        End If

        For i = 1 To 4
            ' Dancer codes 11/13, 21/23, 12/14 and 22/24 map to slots 1 to 4, the same grouping
            ' FlowMonitor uses for field positions.
            Select Case ExDancer(i)
                Case 11, 13
                    Dancer = 1
                Case 21, 23
                    Dancer = 2
                Case 12, 14
                    Dancer = 3
                Case 22, 24
                    Dancer = 4
            End Select

            Select Case Mid(acts, i, 1)

                Case = "1", "5", "6"


                    ' ct=0 resets the count. A count of the same sign adds to the streak, and a
                    ' change of sign starts a new streak at ct. For example, -10 followed by
                    ' ct=-35 gives -45, while 20 followed by -35 gives -35.
                    Select Case ct
                        Case = 0
                            FlowOver(Dancer) = 0
                        Case < 0
                            If FlowOver(Dancer) >= 0 Then FlowOver(Dancer) = ct Else FlowOver(Dancer) += ct
                        Case > 0
                            If FlowOver(Dancer) <= 0 Then FlowOver(Dancer) = ct Else FlowOver(Dancer) += ct
                    End Select

                    ' The flag fires at most once per arming. When FlowCheck is False, the call is
                    ' marshalled through Dispatcher.Invoke so that FlowOverFlag is touched on the
                    ' UI thread.
                    If _flowOverArmed And (Math.Abs(FlowOver(Dancer)) > 40) Then
                        _flowOverArmed = False
                        If FlowCheck = False Then
                            Dispatcher.Invoke(New ExDelegate(AddressOf FlowOverOn))
                        Else
                            FlowOverOn()
                        End If
                    End If

            End Select

        Next

    End Sub

    ''' <summary>
    ''' Builds two strings of four 2-character fields from Msg. Characters 2 to 9 go into T1 and
    ''' characters 10 to 17 go into T2. Each dancer's pair lands at a field position chosen by its
    ''' ExDancer code.
    ''' </summary>
    Private Sub FlowMonitor()

        Dim i As Integer
        Dim T1, T2 As String
        Dim FieldPos As Integer
        Dim CallTxt As String = ""

        If Admin = 0 Then Exit Sub

        T1 = "00 00 00 00"
        T2 = "00 00 00 00"

        On Error Resume Next

        For i = 1 To 4

            Select Case ExDancer(i)
                Case 11, 13
                    FieldPos = 1
                Case 21, 23
                    FieldPos = 4
                Case 12, 14
                    FieldPos = 7
                Case 22, 24
                    FieldPos = 10
            End Select

            ' For example, i=1 with ExDancer(1)=21 puts Msg characters 2 and 3 into T1 characters
            ' 4 and 5.
            Mid(T1, FieldPos, 2) = Mid(Msg, i * 2, 2)
            Mid(T2, FieldPos, 2) = Mid(Msg, i * 2 + 8, 2)

        Next

        ' "F" and "C" fill the first label pair and the call names, and "C" also marks the second
        ' pair "CPL". "K" fills only the second pair. Any other leading character leaves all
        ' labels unchanged.
        Select Case Mid(Msg, 1, 1)

            Case = "F", "C"

                FlowLab1.Content = T1
                FlowLab2.Content = T2

                FlowCallLab1.Content = CallArray(FlowCall1).ShortName
                FlowCallLab2.Content = CallArray(FlowCall2).ShortName

                If Mid(Msg, 1, 1) = "F" Then
                    FlowLab3.Content = ""
                    FlowLab4.Content = ""
                Else
                    FlowLab3.Content = "CPL"
                    FlowLab4.Content = "CPL"
                End If

            Case = "K"
                FlowLab3.Content = T1
                FlowLab4.Content = T2

        End Select

    End Sub

    Private Sub FlowOverOn()
        On Error Resume Next
        FlowOverFlag.Visibility = Visibility.Visible
    End Sub

    Private Sub FlowOverOff()
        On Error Resume Next
        FlowOverFlag.Visibility = Visibility.Hidden
    End Sub

    ''' <summary>
    ''' Shows the verdict for FlowCol 0 to 4, ranging from blank through OK, ! and ? to ??. It
    ''' builds the prefix that marks the routine list entry, and it sets MsgCode for verdicts worse
    ''' than OK.
    ''' </summary>
    Private Sub FlowSetLab()

        Dim g As String
        Dim OverTxt As String = ""
        Dim x As String
        Dim Value As Integer
        Dim MarkPrefix As String = ""

        On Error Resume Next
        FlowLab.Content = ""
        If FlowHandFlag Then
        Else
            FlowLab.BorderBrush = Brushes.White
        End If
        ' The GetColor background lasts only for FlowCol values outside 0 to 4; the Select below
        ' replaces it for those five values.
        FlowLab.Background = GetColor(FlowCol)
        FlowLab.ToolTip = TxtMsg
        Select Case FlowCol
            Case 0
                FlowLab.Content = ""
                MarkPrefix = ""
                FlowLab.Background = Brushes.LightGray
            Case 1
                FlowLab.Content = "OK"
                MarkPrefix = ""
                FlowLab.Background = Brushes.PaleTurquoise
            Case 2
                FlowLab.Content = "!"
                MarkPrefix = "! "
                FlowLab.Background = Brushes.LightSteelBlue
            Case 3
                FlowLab.Content = "?"
                MarkPrefix = "? "
                FlowLab.Background = Brushes.Cornsilk
            Case 4
                FlowLab.Content = "??"
                MarkPrefix = "?? "
                FlowLab.Background = Brushes.LightPink
        End Select

        If Admin = 1 And Routines.BtRoutSpk.Visibility = Visibility.Visible Then
            OverTxt = Routines.Txt10.Text
            ' When FlowInd is 2, the whole routine text is appended; otherwise only the FlowCol
            ' digit is appended.
            If FlowInd = 2 Then
                OverTxt &= vbNewLine & BoxRoutine.Text & vbNewLine
            Else
                OverTxt &= FlowCol
            End If
            Routines.Txt10.Text = OverTxt
        End If

        ' A visible overflow flag adds "o", so FlowCol 3 gives the prefix "o? ".
        If FlowOn = 1 And FlowOverFlag.Visibility = Visibility.Visible Then
            If MarkPrefix = "" Then
                MarkPrefix = "o "
            Else
                MarkPrefix = "o" & MarkPrefix
            End If
        End If

        If MarkPrefix <> "" And FlowCheck = False Then

            x = CType(LstRoutine.Items(FlowInd), ListItem).ListItemNme.ToString
            ' Entries that already start with a mark character (?, !, h or o) are left alone, so
            ' an item is never marked twice.
            If Mid(x, 1, 1) <> "?" And Mid(x, 1, 1) <> "!" And Mid(x, 1, 1) <> "h" And Mid(x, 1, 1) <> "o" Then
                Value = CType(LstRoutine.Items(FlowInd), ListItem).ListItemID
                g = CType(LstRoutine.Items(FlowInd), ListItem).ListItemTag.ToString
                LstRoutine.Items(FlowInd) = New ListItem(Value, g, MarkPrefix & x)
            End If

        End If

        ' This gives MsgCode 82, 83 or 84 for FlowCol 2, 3 or 4.
        If FlowNum > -1 And FlowCol > 1 Then MsgCode = 80 + FlowCol

    End Sub

    ''' <summary>
    ''' Joins fixed-width fields into a key. For example, FlowCall1=7, FlowActs="1234", SquForm=12,
    ''' ActCode="1560" and FlowCall2=45 give "007"+"234"+"012"+"0"+"045"+"560".
    ''' </summary>
    Private Function FlowArchKey() As String

        Dim aa As String

        On Error Resume Next
        aa = Format(FlowCall1, "000") & Mid(FlowActs, 2, 3) & Format(SquForm, "000")
        If Mid(ActCode, 1, 1) = "1" Then
            aa &= "0"
        Else
            aa &= SelArr
        End If
        aa &= Format(FlowCall2, "000") & Mid(ActCode, 2, 3)
        FlowArchKey = aa

    End Function

    ''' <summary>
    ''' Runs only when Admin is not 1. It clears the playback state, copies 18 frames of 8 entries
    ''' with 3 values each, and starts the timer at step 1.
    ''' </summary>
    Private Sub FlowLab_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles FlowLab.MouseDown

        Dim i, j As Integer

        If Admin = 1 Then Exit Sub

        On Error Resume Next

        ExClear()

        For j = 0 To 17
            For i = 1 To 8
                ExFrames(j, i, 0) = FlowFrames(j, i, 0)
                ExFrames(j, i, 1) = FlowFrames(j, i, 1)
                ExFrames(j, i, 2) = FlowFrames(j, i, 2)
            Next
        Next

        ' CallLen 17 matches the last frame index copied above.
        CallLen = 17
        CStep = 1
        Exec = 55
        ExTimer.Start()
        ExWatch.Reset()

    End Sub

    ''' <summary>
    ''' Unlike the FlowLab click handler, this handler has no Admin check.
    ''' </summary>
    Private Sub FlowCallLab1_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles FlowCallLab1.MouseDoubleClick

        LoadCallArray()

    End Sub

End Class
