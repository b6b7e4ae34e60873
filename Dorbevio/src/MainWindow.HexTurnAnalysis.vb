' Builds digit strings that give a turn code for each item from its orientation tag in VTag and
' its position in VLeft and VTop. HexAnalyzeTurnU works on pairs named by label entries. It
' measures each pair's offset in the frame of the first item's orientation and writes codes for
' both items and for the positions opposite them. HexAnalyzeTurnCT classifies each item alone by
' its position relative to the point (3500, 3500). Both read HexMode to choose a 12-item layout
' with identity indices or an 8-item layout mapped through CTIndices, and under On Error Resume
' Next a failing statement is skipped and execution resumes at the next one.
Imports System.Windows.Controls.Button
Imports System.Windows.Controls.Image
Imports SharpGL
Imports SharpGL.SceneGraph.Assets
Imports System.Windows.Threading
Imports SharpGL.Enumerations
Imports System.Speech.Synthesis
Imports System.Net.Mail
Imports System.Windows.Media.Animation
Imports System.Media


Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Returns one digit per position, 4*XBy digits in all (12 or 8). PT false gives codes 3 and 4;
    ''' PT true gives 1 and 2, with 0 for no turn. Positions never assigned end up as 3.
    ''' </summary>
    Private Function HexAnalyzeTurnU(ByVal PT As Boolean) As String
        Dim CTPt, DCT, XBy As Integer

        Dim XI, XPC, XC, XA, XC2, XA2 As Integer

        Dim CTPl(12) As Integer
        Dim XcSt(3) As Integer
        Dim CTIn(12) As Integer
        Dim xSt As String = ""
        On Error Resume Next
        ' Modes below 2 take three pairs from NameLab entries 7 to 9 over 12 identity-indexed
        ' items; other modes take two pairs from CTNameLab entries 5 and 6 over 8 items mapped
        ' through CTIndices.
        Select Case HexMode
            Case Is < 2
                XBy = 3
                For XI = 1 To 12
                    CTIn(XI) = XI
                Next
                XcSt(1) = 7 : XcSt(2) = 8 : XcSt(3) = 9
            Case Else
                XBy = 2
                For XI = 1 To 8
                    CTIn(XI) = CTIndices(XI)
                Next
                XcSt(1) = 5 : XcSt(2) = 6
        End Select
        For XPC = 1 To XBy
            Select Case HexMode
                Case Is < 2
                    ' A label equal to 0 means no pair, so the slot is skipped. Otherwise both
                    ' item numbers are read at fixed character positions: two digits each from
                    ' NameLab, one digit each from CTNameLab.
                    If NameLab(XcSt(XPC)) = 0 Then Continue For
                    XC = CType(Mid(NameLab(XcSt(XPC)), 2, 2), Integer)
                    XA = CType(Mid(NameLab(XcSt(XPC)), 4, 2), Integer)
                Case Else
                    If CTNameLab(XcSt(XPC)) = 0 Then Continue For
                    XC = CType(Mid(CTNameLab(XcSt(XPC)), 1, 1), Integer)
                    XA = CType(Mid(CTNameLab(XcSt(XPC)), 2, 1), Integer)
            End Select

            ' Orientation is the tag's last two digits on a 32-step scale. Values one or two steps
            ' from a multiple of 8 snap to it, so 31 becomes 0 and 9 becomes 8; a value such as 4
            ' stays as it is and falls in the 0 to 7 case below.
            XC2 = CType(Right(VTag(CTIn(XC)), 2), Integer)
            Select Case XC2
                Case 1, 2, 30, 31
                    XC2 = 0
                Case 6, 7, 9, 10
                    XC2 = 8
                Case 14, 15, 17, 18
                    XC2 = 16
                Case 22, 23, 25, 26
                    XC2 = 24
            End Select
            XA2 = CType(Right(VTag(CTIn(XA)), 2), Integer)
            Select Case XA2
                Case 1, 2, 30, 31
                    XA2 = 0
                Case 6, 7, 9, 10
                    XA2 = 8
                Case 14, 15, 17, 18
                    XA2 = 16
                Case 22, 23, 25, 26
                    XA2 = 24
            End Select

            ' Turns the screen offset between the two items into the frame of XC's orientation
            ' quarter: DCT is the offset along that axis and CTPt the offset across it. For
            ' example, orientation 0 with VLeft 1000 for XC and 1500 for XA gives DCT = -500.
            Select Case XC2
                Case 0 To 7
                    DCT = VLeft(CTIn(XC)) - VLeft(CTIn(XA)) : CTPt = VTop(CTIn(XC)) - VTop(CTIn(XA))
                Case 8 To 15
                    DCT = VTop(CTIn(XA)) - VTop(CTIn(XC)) : CTPt = VLeft(CTIn(XC)) - VLeft(CTIn(XA))
                Case 16 To 23
                    DCT = VLeft(CTIn(XA)) - VLeft(CTIn(XC)) : CTPt = VTop(CTIn(XA)) - VTop(CTIn(XC))
                Case 24 To 31
                    DCT = VTop(CTIn(XC)) - VTop(CTIn(XA)) : CTPt = VLeft(CTIn(XA)) - VLeft(CTIn(XC))
            End Select

            Select Case PT
                Case False
                    ' With the same orientation, the item on the negative DCT side gets 4 and the
                    ' other gets 3, so the -500 example gives XC 4 and XA 3; a DCT of 0 leaves
                    ' both unset. With different orientations, both get 4 when DCT is negative and
                    ' both get 3 otherwise.
                    If XA2 = XC2 Then
                        Select Case DCT
                            Case Is < 0
                                CTPl(XC) = 4 : CTPl(XA) = 3
                            Case Is > 0
                                CTPl(XC) = 3 : CTPl(XA) = 4
                        End Select
                    Else
                        Select Case DCT
                            Case Is < 0
                                CTPl(XC) = 4 : CTPl(XA) = 4
                            Case Is >= 0
                                CTPl(XC) = 3 : CTPl(XA) = 3
                        End Select
                    End If
                Case True
                    ' A pair more than 600 apart across the axis gets 0. The same orientation
                    ' gives a 2/1 split by the sign of DCT. Opposite orientations (16 steps apart)
                    ' give both 2 or both 1. Any other pair gets 0.
                    If XC2 = XA2 Then
                        Select Case Math.Abs(CTPt)
                            Case Is > 600
                                CTPl(XC) = 0 : CTPl(XA) = 0
                            Case Else
                                Select Case DCT
                                    Case Is < 0
                                        CTPl(XC) = 2 : CTPl(XA) = 1
                                    Case Is > 0
                                        CTPl(XC) = 1 : CTPl(XA) = 2
                                End Select
                        End Select
                    ElseIf Math.Abs(XA2 - XC2) = 16 Then
                        Select Case Math.Abs(CTPt)
                            Case Is > 600
                                CTPl(XC) = 0 : CTPl(XA) = 0
                            Case Else
                                Select Case DCT
                                    Case Is < 0
                                        CTPl(XC) = 2 : CTPl(XA) = 2
                                    Case Is > 0
                                        CTPl(XC) = 1 : CTPl(XA) = 1
                                End Select
                        End Select
                    Else
                        CTPl(XC) = 0 : CTPl(XA) = 0
                    End If
            End Select
            ' Copies each code to the position half a cycle ahead, wrapping over 4*XBy; with XBy
            ' 3, position 5 copies to 11 and position 8 to 14 - 12 = 2. CTPl is indexed by the
            ' position number XC, not by CTIn(XC), and XC2 and XA2 serve here only as temporaries.
            XC2 = CTPl(XC)
            XC = XC + XBy * 2
            If XC > XBy * 4 Then XC = XC - XBy * 4
            CTPl(XC) = XC2

            XA2 = CTPl(XA)
            XA = XA + XBy * 2
            If XA > XBy * 4 Then XA = XA - XBy * 4
            CTPl(XA) = XA2
        Next
        ' Positions holding 0, whether never set or set to 0 above, are emitted as 3, so the
        ' string has only the digits 1 to 4.
        For XI = 1 To XBy * 4
            If CTPl(XI) = 0 Then CTPl(XI) = 3
            xSt = xSt & CStr(CTPl(XI))
        Next

        Return xSt
    End Function

    ''' <summary>
    ''' Classifies each of the first XBy items alone as 1, 2 or 0 and returns those digits twice.
    ''' Out inverts the choice.
    ''' </summary>
    Private Function HexAnalyzeTurnCT(ByVal Out As Boolean) As String
        Dim Rot, DifP, DifM, CAng, TAng As Double
        Dim TPt, I, XBy As Integer
        Dim xSt As String

        Dim TPl(12) As Integer
        Dim CTIn(12) As Integer
        xSt = ""
        On Error Resume Next

        ' Modes below 2 examine items 1 to 6 of 12; other modes examine the first 4 CTIndices
        ' entries.
        Select Case HexMode
            Case Is < 2
                XBy = 6
                For I = 1 To 12
                    CTIn(I) = I
                Next
            Case Else
                XBy = 4
                For I = 1 To 8
                    CTIn(I) = CTIndices(I)
                Next
        End Select
        For I = 1 To XBy
            ' Orientation comes from tag characters 3 and 4. For an exact quarter orientation, the
            ' item's coordinate plus 300 is compared with the band 3300 to 3800. Inside the band
            ' the code stays 0, and which side gives 1 or 2 depends on the orientation.
            Select Case CType(Mid(VTag(CTIn(I)), 3, 2), Integer)
                Case 0
                    Select Case VLeft(CTIn(I)) + 300
                        Case Is < 3300
                            TPl(CTIn(I)) = 2
                        Case Is > 3800
                            TPl(CTIn(I)) = 1
                    End Select
                Case 8
                    Select Case VTop(CTIn(I)) + 300
                        Case Is < 3300
                            TPl(CTIn(I)) = 1
                        Case Is > 3800
                            TPl(CTIn(I)) = 2
                    End Select
                Case 16
                    Select Case VLeft(CTIn(I)) + 300
                        Case Is < 3300
                            TPl(CTIn(I)) = 1
                        Case Is > 3800
                            TPl(CTIn(I)) = 2
                    End Select
                Case 24
                    Select Case VTop(CTIn(I)) + 300
                        Case Is < 3300
                            TPl(CTIn(I)) = 2
                        Case Is > 3800
                            TPl(CTIn(I)) = 1
                    End Select
                Case Else
                    Dim X, Y As Integer
                    ' For other orientations, the angle of the point from (3500, 3500) comes from
                    ' Atan and is moved into 0 to 2π by quadrant. For example, X 3000 and Y 3000
                    ' give Atan(1) = π/4, and because X < 3500 this becomes 5π/4.
                    X = VLeft(CTIn(I)) + 300 : Y = VTop(CTIn(I)) + 300

                    ' Not dealing with infinity and irrelevant 180' cases
                    CAng = Math.Atan((Y - 3500) / (X - 3500))
                    Select Case CAng
                        Case Is < 0
                            Select Case Y
                                Case Is < 3500
                                    CAng = 2 * Math.PI + CAng
                                Case Is > 3500
                                    CAng = Math.PI + CAng
                            End Select
                        Case Is > 0
                            Select Case X
                                Case Is < 3500
                                    CAng = Math.PI + CAng
                                Case Is > 3500
                                    CAng = CAng
                            End Select
                    End Select

                    ' Reading optimum angle for 0 offset
                    TPt = CType(Mid(VTag(CTIn(I)), 3, 2), Integer)
                    ' Each tag step is π/16, and the angle falls as the step rises: step 8 gives
                    ' 2π, 0 gives π/2, 16 gives 3π/2 and 24 gives π. Rot is the distance from the
                    ' current angle, folded to at most π and then to at most π/2.
                    TAng = Math.PI * (2 - (TPt - 8) / 16)
                    If TAng > Math.PI * 2 Then TAng = TAng - 2 * Math.PI
                    Rot = Math.Abs(TAng - CAng)
                    If Rot > Math.PI Then Rot = 2 * Math.PI - Rot

                    ' Not using pointing outside of the clock
                    If Rot > Math.PI / 2 Then Rot = Math.PI - Rot
                    Select Case Out
                        Case True
                            If Rot < Math.PI / 2 Then Exit Select
                        Case False
                            If Rot > Math.PI / 2 Then Exit Select
                    End Select

                    ' Reading optimum angle for 1 offset
                    TPt = CType(Mid(VTag(CTIn(I)), 3, 2), Integer) + 8
                    If TPt > 31 Then TPt = TPt - 32
                    TAng = Math.PI * (2 - (TPt - 8) / 16)
                    If TAng > Math.PI * 2 Then TAng = TAng - 2 * Math.PI
                    DifP = Math.Abs(TAng - CAng)
                    If DifP > Math.PI Then DifP = 2 * Math.PI - DifP

                    ' Reading optimum angle for -1 offset
                    TPt = CType(Mid(VTag(CTIn(I)), 3, 2), Integer) - 8
                    If TPt < 0 Then TPt = TPt + 32
                    TAng = Math.PI * (2 - (TPt - 8) / 16)
                    If TAng > Math.PI * 2 Then TAng = TAng - 2 * Math.PI
                    DifM = Math.Abs(TAng - CAng)
                    If DifM > Math.PI Then DifM = 2 * Math.PI - DifM

                    ' Without Out, the code names the strictly closest neighbouring quarter, 1 for
                    ' +8 and 2 for -8; with Out, it names the strictly farthest. Otherwise the
                    ' code stays 0.
                    Select Case Out
                        Case False
                            If Math.Abs(DifP) < Math.Abs(Rot) And Math.Abs(DifP) < Math.Abs(DifM) Then
                                TPl(CTIn(I)) = 1
                            End If
                            If Math.Abs(DifM) < Math.Abs(Rot) And Math.Abs(DifM) < Math.Abs(DifP) Then
                                TPl(CTIn(I)) = 2
                            End If
                        Case True
                            If Math.Abs(DifP) > Math.Abs(Rot) And Math.Abs(DifP) > Math.Abs(DifM) Then
                                TPl(CTIn(I)) = 1
                            End If
                            If Math.Abs(DifM) > Math.Abs(Rot) And Math.Abs(DifM) > Math.Abs(DifP) Then
                                TPl(CTIn(I)) = 2
                            End If
                    End Select

            End Select
        Next
        ' With Out, codes 1 and 2 swap for quarter orientations too, while 0 stays 0.
        For I = 1 To XBy
            Select Case CType(Mid(VTag(CTIn(I)), 3, 2), Integer)
                Case 0, 8, 16, 24
                    Select Case Out
                        Case True
                            Select Case TPl(CTIn(I))
                                Case 1 : TPl(CTIn(I)) = 2
                                Case 2 : TPl(CTIn(I)) = 1
                            End Select
                    End Select
            End Select
            xSt = xSt & CStr(TPl(CTIn(I)))
        Next
        ' The result holds the digits twice: "120012" becomes "120012120012".
        xSt = xSt & xSt

        Return xSt
    End Function

End Class
