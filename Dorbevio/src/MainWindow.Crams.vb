' Shows on the LbCrams label which numbered cram pattern, 1 to 16 with an a or b suffix, fits the
' current rotations and places, or steps those settings on to the next pattern. ShowCrams packs
' RotB, RotG, BPlace and GPlace into one four-digit key and looks it up in fixed tables. The
' display path sets the label's text, tooltip and colour. The step path turns the key's successor
' into four FasrClick calls and, if chat is on, sends a ChatSend message. The label is cleared at
' the start of every call, so every early exit leaves it blank, and only SquForm values 25, 46 and
' 49 with SelArr of 4 or less get past the guards.
Imports System.Data.OleDb
Imports System.Media
Imports System.IO.Ports

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' When NextC is False the current pattern is shown on LbCrams; when True the settings are
    ''' advanced to the next pattern and the label is left cleared.
    ''' </summary>
    Private Sub ShowCrams(ByVal NextC As Boolean)

        Dim CramNum As Integer
        Dim SelArray As Integer
        Dim CurC As Integer
        Dim holdstr As String = ""

        ' A runtime error in any later statement, such as a failed CInt, is skipped and execution
        ' continues at the next line, so a failure can leave the label or the click sequence half
        ' done.
        On Error Resume Next
        CurC = SquForm
        ' Clearing happens before the guards, so a call that exits early still wipes whatever
        ' pattern was shown before.
        LbCrams.Content = ""
        LbCrams.ToolTip = ""
        LbCrams.Background = GetColor(0)

        ' Every other SquForm value leaves the label empty and changes nothing.
        If CurC <> 25 And CurC <> 46 And CurC <> 49 Then Exit Sub

        SelArray = SelArr

        ' SelArr values 0 to 4 continue; with 3 or 4 the pattern text still shows but its colour
        ' is dropped further down.
        If SelArray > 4 Then Exit Sub

        ' Each setting is assumed to be a single digit, giving a four-digit key; for example
        ' RotB=1, RotG=2, BPlace=3, GPlace=4 yields 1234.
        Dim SPlace As Integer = RotB * 1000 + RotG * 100 + BPlace * 10 + GPlace

        If Not NextC Then

            Select Case CurC

                Case 25, 46, 49

                    ' Each pattern number owns four keys. Odd numbers always have first digit 1
                    ' and even numbers have first digit 2. A key not in the table leaves CramNum
                    ' at 0, so no Case below matches and the label stays blank.
                    Select Case SPlace
                        Case 1111, 1122, 1133, 1144
                            CramNum = 1
                        Case 2211, 2222, 2233, 2244
                            CramNum = 2

                        Case 1141, 1112, 1123, 1134
                            CramNum = 3
                        Case 2214, 2221, 2232, 2243
                            CramNum = 4

                        Case 1113, 1124, 1131, 1142
                            CramNum = 5
                        Case 2213, 2224, 2231, 2242
                            CramNum = 6

                        Case 1143, 1114, 1121, 1132
                            CramNum = 7
                        Case 2241, 2212, 2223, 2234
                            CramNum = 8

                        Case 1211, 1233, 1224, 1242
                            CramNum = 9
                        Case 2113, 2131, 2122, 2144
                            CramNum = 10

                        Case 1213, 1231, 1222, 1244
                            CramNum = 11
                        Case 2111, 2133, 2124, 2142
                            CramNum = 12

                        Case 1212, 1221, 1234, 1243
                            CramNum = 13
                        Case 2112, 2121, 2134, 2143
                            CramNum = 14

                        Case 1214, 1241, 1223, 1232
                            CramNum = 15
                        Case 2114, 2141, 2123, 2132
                            CramNum = 16
                    End Select

                Case 0
                    Select Case SPlace
                        Case 1231, 1244, 1213, 1222
                            CramNum = 1
                        Case 2131, 2144, 2113, 2122
                            CramNum = 2

                        Case 1243, 1212, 1221, 1234
                            CramNum = 3
                        Case 2132, 2141, 2114, 2123
                            CramNum = 4

                        Case 1211, 1224, 1233, 1242
                            CramNum = 5
                        Case 2133, 2142, 2124, 2111
                            CramNum = 6

                        Case 1241, 1214, 1223, 1232
                            CramNum = 7
                        Case 2121, 2134, 2143, 2112
                            CramNum = 8


                        Case 1142, 1131, 1113, 1124
                            CramNum = 9
                        Case 2244, 2233, 2211, 2222
                            CramNum = 10

                        Case 1144, 1111, 1133, 1122
                            CramNum = 11
                        Case 2242, 2231, 2213, 2224
                            CramNum = 12

                        Case 1141, 1112, 1123, 1134
                            CramNum = 13
                        Case 2241, 2223, 2243, 2212
                            CramNum = 14

                        Case 1132, 1143, 1121, 1114
                            CramNum = 15
                        Case 2243, 2214, 2221, 2232
                            CramNum = 16
                    End Select

            End Select

            ' For SquForm 46 and 49, 9 and 11, 10 and 12, 13 and 15, and 14 and 16 trade places.
            ' So key 1211 shows "#5a" under 25 but "#6a" under 46, while numbers 1 to 8 are
            ' unchanged.
            If CurC = 46 Or CurC = 49 Then
                Select Case CramNum
                    Case 9, 10, 13, 14
                        CramNum = CramNum + 2
                    Case 11, 12, 15, 16
                        CramNum = CramNum - 2
                End Select
            End If

            ' Odd numbers get the "a" suffix and even numbers "b", pairing 1 and 2 as #1, 3 and 4
            ' as #2, and so on. Colour 5 marks odd numbers up to 7, colour 6 marks even ones up to
            ' 8 and odd ones from 9, and colour 16 marks even ones from 10.
            Select Case CramNum
                Case 1
                    LbCrams.Content = "#1a"
                    LbCrams.Background = GetColor(5)
                    LbCrams.ToolTip = "ALL W/PT IN SEQU"
                Case 2
                    LbCrams.Content = "#1b"
                    LbCrams.Background = GetColor(6)
                    LbCrams.ToolTip = "ALL W/PT OUT OF SEQUENCE"
                Case 3
                    LbCrams.Content = "#2a"
                    LbCrams.Background = GetColor(5)
                    LbCrams.ToolTip = "ALL W/CRN IN SEQU"
                Case 4
                    LbCrams.Content = "#2b"
                    LbCrams.Background = GetColor(6)
                    LbCrams.ToolTip = "ALL W/CRN OUT OF SEQUENCE"
                Case 5
                    LbCrams.Content = "#3a"
                    LbCrams.Background = GetColor(5)
                    LbCrams.ToolTip = "ALL W/OPP IN SEQU"
                Case 6
                    LbCrams.Content = "#3b"
                    LbCrams.Background = GetColor(6)
                    LbCrams.ToolTip = "ALL W/OPP OUT OF SEQUENCE"
                Case 7
                    LbCrams.Content = "#4a"
                    LbCrams.Background = GetColor(5)
                    LbCrams.ToolTip = "ALL W/RH IN SEQU"
                Case 8
                    LbCrams.Content = "#4b"
                    LbCrams.Background = GetColor(6)
                    LbCrams.ToolTip = "ALL W/RH OUT OF SEQUENCE"
                Case 9
                    LbCrams.Content = "#5a"
                    LbCrams.Background = GetColor(6)
                    LbCrams.ToolTip = "LEFT W/PT, RIGHT W/OPP, BS IN SEQU"
                Case 10
                    LbCrams.Content = "#5b"
                    LbCrams.Background = GetColor(16)
                    LbCrams.ToolTip = "LEFT W/OPP, RIGHT W/PT, BS OUT OF SEQU"
                Case 11
                    LbCrams.Content = "#6a"
                    LbCrams.Background = GetColor(6)
                    LbCrams.ToolTip = "LEFT W/OPP, RIGHT W/PT, BS IN SEQU"
                Case 12
                    LbCrams.Content = "#6b"
                    LbCrams.Background = GetColor(16)
                    LbCrams.ToolTip = "LEFT W/PT, RIGHT W/OPP, BS OUT OF SEQU"
                Case 13
                    LbCrams.Content = "#7a"
                    LbCrams.Background = GetColor(6)
                    LbCrams.ToolTip = "LEFT W/RH, RIGHT W/CRN, BS IN SEQU"
                Case 14
                    LbCrams.Content = "#7b"
                    LbCrams.Background = GetColor(16)
                    LbCrams.ToolTip = "LEFT W/CRN, RIGHT W/RH, BS OUT OF SEQU"
                Case 15
                    LbCrams.Content = "#8a"
                    LbCrams.Background = GetColor(6)
                    LbCrams.ToolTip = "LEFT W/CRN, RIGHT W/RH, BS IN SEQU"
                Case 16
                    LbCrams.Content = "#8b"
                    LbCrams.Background = GetColor(16)
                    LbCrams.ToolTip = "LEFT W/RH, RIGHT W/CRN, BS OUT OF SEQU"
            End Select
            ' With SelArr 3 or 4 the text and tooltip remain but the background returns to
            ' GetColor(0).
            If SelArray > 2 Then LbCrams.Background = GetColor(0)
            ' Leaving here keeps the display path from ever reaching the click and chat code
            ' below.
            Exit Sub
        End If

        Select Case CurC

            Case 25, 46, 49

                If SelArray > 5 Then Exit Sub

                ' All 64 keys form four cycles of 16. Each key maps to a key whose number in the
                ' first display table is one higher, and 16 wraps to 1: 1111 (1) goes to 2211 (2),
                ' then 1112 (3), and on to 2114 (16), which returns to 1111. Stepping uses the
                ' unswapped numbering, so under 46 and 49 the displayed numbers run 1 to 8, then
                ' 11, 12, 9, 10, 15, 16, 13, 14.
                Select Case SPlace
                    Case 1111
                        holdstr = "2211"
                    Case 1122
                        holdstr = "2222"
                    Case 1133
                        holdstr = "2233"
                    Case 1144
                        holdstr = "2244"

                    Case 2211
                        holdstr = "1112"
                    Case 2222
                        holdstr = "1123"
                    Case 2233
                        holdstr = "1134"
                    Case 2244
                        holdstr = "1141"

                    Case 1141
                        holdstr = "2243"
                    Case 1112
                        holdstr = "2214"
                    Case 1123
                        holdstr = "2221"
                    Case 1134
                        holdstr = "2232"

                    Case 2214
                        holdstr = "1113"
                    Case 2221
                        holdstr = "1124"
                    Case 2232
                        holdstr = "1131"
                    Case 2243
                        holdstr = "1142"

                    Case 1113
                        holdstr = "2213"
                    Case 1124
                        holdstr = "2224"
                    Case 1131
                        holdstr = "2231"
                    Case 1142
                        holdstr = "2242"

                    Case 2213
                        holdstr = "1114"
                    Case 2224
                        holdstr = "1121"
                    Case 2231
                        holdstr = "1132"
                    Case 2242
                        holdstr = "1143"

                    Case 1143
                        holdstr = "2241"
                    Case 1114
                        holdstr = "2212"
                    Case 1121
                        holdstr = "2223"
                    Case 1132
                        holdstr = "2234"

                    Case 2241
                        holdstr = "1242"
                    Case 2212
                        holdstr = "1211"
                    Case 2223
                        holdstr = "1224"
                    Case 2234
                        holdstr = "1233"

                    Case 1211
                        holdstr = "2113"
                    Case 1233
                        holdstr = "2131"
                    Case 1224
                        holdstr = "2122"
                    Case 1242
                        holdstr = "2144"

                    Case 2113
                        holdstr = "1213"
                    Case 2131
                        holdstr = "1231"
                    Case 2122
                        holdstr = "1222"
                    Case 2144
                        holdstr = "1244"

                    Case 1213
                        holdstr = "2111"
                    Case 1231
                        holdstr = "2133"
                    Case 1222
                        holdstr = "2124"
                    Case 1244
                        holdstr = "2142"

                    Case 2111
                        holdstr = "1212"
                    Case 2133
                        holdstr = "1234"
                    Case 2124
                        holdstr = "1221"
                    Case 2142
                        holdstr = "1243"

                    Case 1212
                        holdstr = "2112"
                    Case 1221
                        holdstr = "2121"
                    Case 1234
                        holdstr = "2134"
                    Case 1243
                        holdstr = "2143"

                    Case 2112
                        holdstr = "1214"
                    Case 2121
                        holdstr = "1223"
                    Case 2134
                        holdstr = "1232"
                    Case 2143
                        holdstr = "1241"

                    Case 1214
                        holdstr = "2114"
                    Case 1241
                        holdstr = "2141"
                    Case 1223
                        holdstr = "2123"
                    Case 1232
                        holdstr = "2132"

                    Case 2114
                        holdstr = "1111"
                    Case 2141
                        holdstr = "1144"
                    Case 2123
                        holdstr = "1122"
                    Case 2132
                        holdstr = "1133"

                End Select

        End Select

        ' An unmatched key leaves holdstr empty and nothing is clicked; ReadyToQuit must also
        ' return True before any setting is changed.
        If holdstr = "" Or Not ReadyToQuit() Then Exit Sub
        ' Immune stays True for the three S and B calls only and is cleared before the G call, so
        ' that last call runs with it False.
        Immune = True
        ' The first digit of the new key goes out as an S value of 1 or 2.
        FasrClick("S", CInt(Mid(holdstr, 1, 1)), True)
        ' Adding 2 turns the second digit's 1 or 2 into an S value of 3 or 4; for 2211 the calls
        ' are S 2, S 3, B 1, G 1.
        FasrClick("S", CInt(Mid(holdstr, 2, 1)) + 2, True)
        FasrClick("B", CInt(Mid(holdstr, 3, 1)), True)
        Immune = False
        ' The fourth digit is passed as the G value, after Immune has been reset.
        FasrClick("G", CInt(Mid(holdstr, 4, 1)), True)

        ' The message is "II", SquForm as three digits, SelArr, the four settings, Flipped,
        ' UserName padded to 15 characters and "XYZ". All of these are read after the clicks, so
        ' it carries whatever values they hold at that point.
        If Chat = 1 And Not ChatBlock Then ChatSend("II" & Format(SquForm, "000") & SelArr & RotB & RotG & BPlace & GPlace & Flipped & UserName.PadRight(15) & "XYZ")

    End Sub

End Class
