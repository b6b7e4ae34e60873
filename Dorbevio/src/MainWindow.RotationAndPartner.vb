' Works out how two groups of four codes in VTag sit around eight slots and flags who is paired
' with whom. GetRot groups codes by thousands digit, strings their second digits together in slot
' order, and records the rotation type and the rank of the digit-1 member. GetPartner reads slot
' pairs from NameLab(5) and NameLab(6) and sets Affiliation flags. With On Error Resume Next, a
' failing statement is skipped rather than stopping the routine.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Imports System.Data.OleDb
Imports Microsoft.Win32
Imports System.Windows.Threading
Imports System.Media
Imports System.Threading.Thread
Imports System.Timers

Partial Public Class MainWindow
    Inherits Window

    Private Sub GetRot()
        On Error Resume Next

        Dim TheWord As String
        Dim tDir As String
        Dim n As Integer
        Dim i As Integer

        tDir = ""
        n = 0
        For i = 1 To 8
            ' Only codes 1000 to 1999 join this group, taken in slot order, so n is the rank
            ' within the group, not the slot number.
            If CInt(Int(VTag(i) / 1000)) = 1 Then
                n += 1
                ' Mid takes the second character of the code as text, so 1300 gives "3".
                TheWord = Mid(VTag(i), 2, 1)
                If TheWord = "1" Then
                    BPlace = n
                End If
                tDir &= TheWord
            End If
        Next
        ' Example: group codes 1200, 1300, 1400, 1100 give "2341", a shift of 1234, so RotB is 1
        ' and BPlace is 4. A missing or repeated digit falls to 0.
        Select Case tDir
            Case "1234", "2341", "3412", "4123"
                RotB = 1
            Case "1432", "2143", "3214", "4321"
                RotB = 2
            Case Else
                RotB = 0
        End Select

        tDir = ""
        n = 0
        For i = 1 To 8
            ' The same pass for codes 2000 to 2999 fills GPlace and RotG.
            If CInt(Int(VTag(i) / 1000)) = 2 Then
                n += 1
                TheWord = Mid(VTag(i), 2, 1)
                If TheWord = "1" Then
                    GPlace = n
                End If
                tDir &= TheWord
            End If
        Next
        Select Case tDir
            Case "1234", "2341", "3412", "4123"
                RotG = 1
            Case "1432", "2143", "3214", "4321"
                RotG = 2
            Case Else
                RotG = 0
        End Select

    End Sub

    Private Sub GetPartner()

        Dim n As Integer
        Dim GLook As Integer
        Dim r As Integer
        Dim Hold(4) As Integer
        Dim x As Integer
        Dim Along As Integer
        Dim Lookee As Integer
        On Error Resume Next
        For x = 1 To 8
            Affiliation(x) = False
        Next
        ' Lookee and GLook are not reset between the two passes, so one can come from each NameLab
        ' entry, and a later find overwrites an earlier one.
        For n = 5 To 6
            If NameLab(n) <> 0 Then
                ' Splits the value into two slots and adds the slot four further round, wrapping
                ' past 8. NameLab 27 gives Hold 2, 7, 6, 3.
                Hold(1) = Int(NameLab(n) / 10)
                Hold(3) = Hold(1) + 4
                If Hold(3) > 8 Then Hold(3) = Hold(3) - 8
                Hold(2) = NameLab(n) - Hold(1) * 10
                Hold(4) = Hold(2) + 4
                If Hold(4) > 8 Then Hold(4) = Hold(4) - 8

                Dim BFound As Integer = 0
                Dim GFound As Integer = 0
                For r = 1 To 4
                    ' Hold is scanned in order, and the first slot whose code is in 1100–1199 or
                    ' 1200–1299 ends the scan.
                    Select Case CInt(Int(VTag(Hold(r)) / 100))
                        Case 11
                            BFound = Hold(r)
                            Exit For
                        Case 12
                            GFound = Hold(r)
                            Exit For
                    End Select
                Next
                If BFound = 0 And GFound = 0 Then
                    Continue For
                ElseIf BFound > 0 And GFound > 0 Then
                    For Along = 1 To 8
                        If Along = Hold(1) Or Along = Hold(2) Or Along = Hold(3) Or Along = Hold(4) Then
                            Continue For
                        End If
                        If Math.Abs(Along - BFound) = 1 Or Math.Abs(Along - BFound) = 7 Then
                            Lookee = Along
                        End If
                        If Math.Abs(Along - GFound) = 1 Or Math.Abs(Along - GFound) = 7 Then
                            GLook = Along
                        End If
                    Next
                    Exit For
                ElseIf BFound > 0 And GFound = 0 Then
                    For Along = 1 To 4
                        If Hold(Along) = BFound Then
                            ' The partner is the other slot of the same pair: Hold(1) with
                            ' Hold(2), Hold(3) with Hold(4).
                            Select Case Along
                                Case 1
                                    Lookee = Hold(2)
                                Case 2
                                    Lookee = Hold(1)
                                Case 3
                                    Lookee = Hold(4)
                                Case 4
                                    Lookee = Hold(3)
                            End Select
                            Exit For
                        End If
                    Next
                    BFound = 0
                ElseIf GFound > 0 And BFound = 0 Then
                    For Along = 1 To 4
                        If Hold(Along) = GFound Then
                            Select Case Along
                                Case 1
                                    GLook = Hold(2)
                                Case 2
                                    GLook = Hold(1)
                                Case 3
                                    GLook = Hold(4)
                                Case 4
                                    GLook = Hold(3)
                            End Select
                            Exit For
                        End If
                    Next
                    GFound = 0
                    Continue For
                End If
            End If

        Next
        ' Both must be found. Otherwise every flag stays False from the reset.
        If Lookee = 0 Or GLook = 0 Then
            Exit Sub
        End If
        r = CInt(Mid(VTag(Lookee), 2, 1))
        Affiliation(r) = True
        ' Lowers the second digit by one, wrapping 0 to 4, then offsets into flags 5 to 8. Digit 1
        ' sets Affiliation(8), and digit 3 sets Affiliation(6).
        r = CInt(Mid(VTag(GLook), 2, 1)) - 1
        If r = 0 Then
            r = 4
        End If
        Affiliation(r + 4) = True

    End Sub

End Class
