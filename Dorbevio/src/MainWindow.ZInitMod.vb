' Loads a saved routine step whose tag string carries a "Z" control block and applies it to the
' window. ZInitMod slices that fixed-position string into mode, plane, flip, arrangement and
' per-dancer fields. It makes two passes, first the Z block and then the M block, each reading one
' Formations row over the shared Connection. Each pass fills ExFrames and ExDancer, which are
' finally copied into VLeft, VTop and VTag. YSetFlip splits a combined index into Flipped and
' SelArr and refreshes the F and R labels.
Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' LInd indexes LstRoutine; the item's ListItemTag is the control string, read by 1-based Mid
    ''' offsets throughout, so any change to its layout must move every offset below.
    ''' </summary>
    Private Sub ZInitMod(ByVal LInd As Integer)
        Dim K, W1, CntlC, CntlFlip As Integer
        Dim CntlPos, Critter, ConXX, ZSt2 As Integer
        Dim PickV As Boolean
        Dim FRS As OleDbDataAdapter
        Dim FRQ As DataSet
        Dim WW(8), WX(8) As Integer
        Dim Temp As String = ""
        Dim Nam2 As String = ""
        Dim FormCode(6) As Integer
        Dim ArrT As String = ""
        Dim ConTmp(8) As Integer
        Dim TStr2 As String
        Dim IZCode, ViewPos As Integer
        Dim SQL As String
        Dim AItem As Image
        Dim ZV As Integer
        Dim FormPos, W5, W6 As Integer
        Dim CntlCode As String = ""
        ' Any runtime error jumps to EndStop, which resumes at the statement after the failing
        ' one, so a bad field leaves the value before it unchanged rather than aborting.
        On Error GoTo EndStop

        CntlCode = CType(LstRoutine.Items(LInd), MainModule.ListItem).ListItemTag.ToString

        ' Character 4 must be "Z"; blank or other tags are left for other loaders.
        If Trim(CntlCode) = "" Or Mid(CntlCode, 4, 1) <> "Z" Then Exit Sub
        'Unselect anything in the form lists
        Immune = True
        ComForms.SelectedIndex = -1
        ComFGroups.SelectedIndex = -1
        Immune = False
        If RMode <> 2 Then GrdAsym.Visibility = Visibility.Visible
        'Set Constraint Parameter Block
        ZMode = Mid$(CntlCode, 5, 1)
        ZPlane = Mid$(CntlCode, 6, 1)
        ArrT = Mid$(CntlCode, 9, 4)
        If RMode <> 2 Then
            Select Case Mid$(CntlCode, 7, 1)
                Case "G", "T" : GSwap = 1
                Case Else : GSwap = 0
            End Select
        End If
        ActCode = ArrT
        SymCode = Mid$(CntlCode, 13, 4)
        ZForm = Mid$(CntlCode, 17, 3)
        ZFlip = Mid$(CntlCode, 20, 1)
        ZArr = Mid$(CntlCode, 21, 3)
        MForm = Mid$(CntlCode, 37, 3)
        MFlip = Mid$(CntlCode, 40, 1)
        MArr = Mid$(CntlCode, 41, 3)
        ViewPos = Mid$(CntlCode, 36, 1)
        'Show the form shape
        SetActsFromCode(ArrT)
        Select Case ZMode     'Jump to correct numerical form set
            Case 0, 1, 2, 3, 5, 6        'Regular form or critter
                YZMCheck.Visibility = Visibility.Hidden
                YZMCheck.IsChecked = False
            ' Mode 4 is stored as mode 3 with YZMCheck ticked and SymCode zeroed; IsLoad is True
            ' only around the tick.
            Case 4
                SymCode = 0
                IsLoad = True
                YZMCheck.IsChecked = True
                IsLoad = False
                ZMode = 3
                YZMCheck.Visibility = Visibility.Visible
        End Select
        If YZMCheck.IsChecked = True And ZMode = 3 Then ZModeLabel.Visibility = Visibility.Visible Else ZModeLabel.Visibility = Visibility.Hidden

        ZPlaneImage1.Visibility = Visibility.Visible : ZPlaneImage2.Visibility = Visibility.Visible
        ZPlaneImage3.Visibility = Visibility.Visible : ZPlaneImage4.Visibility = Visibility.Visible
        ' All four plane images are shown, then only the one numbered by ZPlane is hidden.
        AItem = CType(GrdAsym.FindName("ZPlaneImage" & ZPlane), Image)
        AItem.Visibility = Visibility.Hidden

        If RMode <> 2 Then
            ' ZClick takes the plane offset by 4 per mode, e.g. mode 2 and plane 3 give ZClick(7).
            Select Case ZMode - 1
                Case 0      'Plane X, dancers
                    ZClick(ZPlane) : ZFormLabel.Background = GetColor(2)
                    MFormLabel.Background = Brushes.Lavender
                Case 1      'Plane Y, shells
                    ZClick(ZPlane + 4) : ZFormLabel.Background = Brushes.Lavender
                    MFormLabel.Background = GetColor(2)
                Case 2      'Plane Z, both
                    ZClick(ZPlane + 8) : ZFormLabel.Background = GetColor(2)
                    MFormLabel.Background = GetColor(2)
            End Select
        End If

        For K = 1 To 8 : ZShell(K) = 0 : ZPos(K) = 0 : MShell(K) = 0 : MPos(K) = 0 : Next
        'This first block supercedes (old style control blocks?
        For IZCode = 1 To 8
            ' Nonzero digits in characters 24-31 give Z positions, and the nth one takes its WW
            ' digit from character 31+n; e.g. "10203000" sets ZPos(1)=1, ZPos(3)=2, ZPos(5)=3 with
            ' WW from characters 32, 33, 34. The M block does the same from 44-51 and 52 onward.
            FormPos = Mid(CntlCode, IZCode + 23, 1)      'This is probably not needed
            If FormPos > 0 Then ZPos(IZCode) = FormPos : W5 = W5 + 1 : WW(IZCode) = Mid(CntlCode, 31 + W5, 1)
            FormPos = Mid(CntlCode, IZCode + 43, 1)      'This is probably not needed
            If FormPos > 0 Then MPos(IZCode) = FormPos : W6 = W6 + 1 : WX(IZCode) = Mid(CntlCode, 51 + W6, 1)
        Next
        Select Case ZMode - 1
            Case 0, 2
                ' Arrangements under 10 are base arrangements; 10 and up are set numbers handled
                ' by YBGSet below.
                If ZArr < 10 Then ZActives(False) : YBlock = False
            Case 1
                If MArr < 10 Then ZActives(True) : YBlock = False
        End Select
        CrtActName = ""
        For CntlC = 1 To 8 : ShAct(CntlC) = 0 : ConTmp(CntlC) = 0 : Next

        'Loop for both Z and M control blocks
        Do
            'Set the form number
            Select Case PickV
                ' PickV starts False, so the Z block is processed first and the M block second.
                Case False : ZSt2 = ZForm : ConXX = ZArr : CntlFlip = ZFlip
                Case True : ZSt2 = MForm : ConXX = MArr : CntlFlip = MFlip
            End Select
            FRQ = New DataSet
            SQL = "SELECT * FROM Formations WHERE FormID = " & (ZSt2) & ";"
            FRS = New OleDbDataAdapter(SQL, Connection) : FRS.Fill(FRQ, "Form")
            ' Column 22 holds the six-digit base form code and column 21 the banner group list.
            Temp = FRQ.Tables("Form").Rows(0).Item(22).ToString
            TStr2 = FRQ.Tables("Form").Rows(0).Item(21).ToString 'Get Banner group list
            Nam2 = GetFormName(ZSt2, False)
            ' The stored name is two 20-character halves joined by one space.
            Nam2 = Trim(Mid(Nam2, 1, 20)) & " " & Trim(Mid(Nam2, 21, 20))

            Select Case PickV
                Case False : ZFormLabel.Content = Nam2 & " (" & ZFlip & ")"
                Case True : MFormLabel.Content = Nam2 & " (" & MFlip & ")"
            End Select

            For CntlC = 1 To 6
                FormCode(CntlC) = Mid(Temp, CntlC, 1)           'Formcode has base form
            Next
            Select Case ConXX
                Case Is < 10
                    ' Base arrangements pick one digit of the form code and expand it into eight
                    ' target digits, one per position.
                    Temp = GetArrTag(FormCode(ConXX))            'takes base formcode and returns target
                    For K = 1 To 8
                        ConTmp(K) = Mid(Temp, K, 1)
                    Next
                Case Else       'Replacement for requesting a form set
                    Temp = YBGSet(ConXX)
                    ' A five-character, nonzero banner list reorders the set: for each K from 1 to
                    ' 4, the digit at K+1 is a position.
                    If CInt(TStr2) = 0 Or Len(TStr2) <> 5 Then
                        For K = 1 To 8
                            ConTmp(K) = Mid(Temp, K, 1)
                        Next
                    Else
                        For K = 1 To 4
                            W1 = Mid(TStr2, K + 1, 1)              'Figure new position
                            ConTmp(W1) = CInt(Mid(Temp, K, 1)) + 1
                            ' The partner sits four positions on, wrapped past 8, so position 6
                            ' pairs with 2; both digits stored are one higher than in the set
                            ' string.
                            W1 = W1 + 4                           'Split figure with it's partner
                            If W1 > 8 Then W1 = W1 - 8
                            ConTmp(W1) = CInt(Mid(Temp, K + 4, 1)) + 1
                        Next
                    End If
            End Select

            'Loop for each active dancer in the form (to find frames)
            For ZV = 1 To 8
                Select Case PickV
                    Case False
                        ' A zero position means the dancer is not in this block and is skipped.
                        CntlPos = ZPos(ZV)            'Figure the form position
                        If CntlPos = 0 Then GoTo NextW
                    Case True
                        CntlPos = MPos(ZV)            'Figure the form position
                        If CntlPos = 0 Then GoTo NextW
                End Select

                ' The position column holds X in characters 1-4, Y in 5-8 and the critter number
                ' in 9-10.
                CntlCode = FRQ.Tables("Form").Rows(0).Item(CntlPos).ToString   'This gets the position data for this dancer
                Critter = Mid(CntlCode, 9, 2)
                ' Each flip turns the square a quarter further about 4400 and advances the critter
                ' by 8 modulo 32; e.g. flip 1 turns X 1000, Y 3000 into X 3000, Y 3400, and
                ' critter 28 becomes 4.
                Select Case CntlFlip   ' * = based on the plane flipped
                    Case 0  'Sets original orientations
                        ExFrames(1, ZV, 0) = Mid(CntlCode, 1, 4)
                        ExFrames(1, ZV, 1) = Mid(CntlCode, 5, 4)
                    Case 1
                        ExFrames(1, ZV, 0) = Mid(CntlCode, 5, 4)       '*
                        ExFrames(1, ZV, 1) = 4400 - CInt(Mid(CntlCode, 1, 4))
                        Critter = Critter + 8
                        If Critter > 31 Then Critter = Critter - 32            '*
                    Case 2
                        ExFrames(1, ZV, 0) = 4400 - CInt(Mid(CntlCode, 1, 4))  '*
                        ExFrames(1, ZV, 1) = 4400 - CInt(Mid(CntlCode, 5, 4))
                        Critter = Critter + 16                                 '*
                        If Critter > 31 Then Critter = Critter - 32
                    Case 3
                        ExFrames(1, ZV, 0) = 4400 - CInt(Mid(CntlCode, 5, 4))
                        ExFrames(1, ZV, 1) = Mid(CntlCode, 1, 4)       '*
                        Critter = Critter + 24
                        If Critter > 31 Then Critter = Critter - 32            '*
                End Select
                ' The M pass runs second, so a dancer present in both blocks keeps the M values.
                ExFrames(1, ZV, 2) = Critter     'storage for critter/palette data
                Select Case PickV               'Now build the exdancers array
                    Case False
                        ' The arrangement digit is the tens and the WW digit the units, e.g. 3 and
                        ' 2 give 32.
                        ExDancer(ZV) = (ConTmp(CntlPos) * 10) + WW(ZV)
                        ZShell(ZV) = ExDancer(ZV)
                    Case True
                        ExDancer(ZV) = (ConTmp(CntlPos) * 10) + WX(ZV)
                        MShell(ZV) = ExDancer(ZV)
                End Select
                ' In run modes only the dancers of the block matching ZMode are marked active.
                If RMode > 0 Then
                    If ZMode = 1 And Not PickV Then ShAct(ZV) = ZV
                    If ZMode = 2 And PickV Then ShAct(ZV) = ZV
                End If

NextW:      Next
            If Not PickV Then
                PickV = True
            Else
                Exit Do
            End If
        Loop
        ' When MLoad or WMoved is set, the static positions below are left unchanged.
        If MLoad = True Or WMoved = True Then Exit Sub
        If RMode > 0 Then
            If ZMode = 3 Then
                For K = 1 To 8 : ShAct(K) = K : Next
            End If
        Else                'Edit mode
            ' Edit mode opens panel 4 for base arrangements, 5 for sets and 6 when both blocks are
            ' in play, then rebuilds the square from the chosen form.
            Select Case ZMode - 1
                Case 0
                    Select Case ZArr
                        Case Is < 10
                            YOpen(4)
                            YRegLab.Content = ""
                        Case Else
                            YOpen(5) : YGet(ZForm, Temp, 3)
                    End Select
                    Flipped = ZFlip : ZSt2 = ZForm
                Case 1
                    Select Case MArr
                        Case Is < 10
                            YOpen(4)
                            YRegLab.Content = ""
                        Case Else
                            YOpen(5) : YGet(MForm, Temp, 3)
                    End Select
                    Flipped = MFlip : ZSt2 = MForm
                Case 2
                    YBlock = True
                    YOpen(6)
                    YRegLab.Content = ""
                    Flipped = ZFlip : ZSt2 = ZForm
            End Select
            SetFasrLabs("F") : SquForm = ZSt2
            ReviseArr(ZSt2, True) : YCalls(ZSt2) : GetActives(ZSt2) : ListCalls(ZSt2)
            For K = 1 To 8 : ShAct(K) = K : Next
            CStep = 1 : CallLen = 1 : Exec = 0 : OrientTolerance = False : DrawSquare()

        End If
        'Apply changes to static positions
        For K = 1 To 8
            ' VTag packs dancer code and critter as code times 100 plus critter, e.g. 32 and 4
            ' give 3204.
            VLeft(K) = ExFrames(1, K, 0)
            VTop(K) = ExFrames(1, K, 1)
            VTag(K) = (ExDancer(K) * 100) + ExFrames(1, K, 2)
        Next
        Exit Sub
' Reached only through the error trap.
EndStop:
        Resume Next
    End Sub

    ''' <summary>
    ''' Values up to 64 are a plain flip number; larger ones carry flip and arrangement together.
    ''' </summary>
    Private Sub YSetFlip(ByVal AInd As Integer)
        'Figure what arrangement we are working with
        On Error Resume Next
        If AInd > 64 Then
            AInd = AInd - 64
            ' After removing 64, every six values form one flip group, so 73 gives 9, which is
            ' flip 1 with SelArr 3.
            Select Case AInd
                Case Is < 6 : Flipped = 0 : SelArr = AInd
                Case Is < 12 : Flipped = 1 : SelArr = AInd - 6
                Case Is < 18 : Flipped = 2 : SelArr = AInd - 12
                Case Else : Flipped = 3 : SelArr = AInd - 18
            End Select
        Else
            Flipped = AInd
        End If
        ' Both label sets are refreshed on every call, whichever branch set the values.
        SetFasrLabs("F")
        SetFasrLabs("R")
    End Sub
End Class
