#Region "Imports statements"

Imports System.Data
Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Threading
Imports SharpGL
Imports System.Windows.Markup

#End Region

Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "Global declarations"

#End Region

#Region "Field Declarations"

    'Hex Variables

#End Region

#Region "Controls"

#End Region

End Class

#Region "Module Managing Methods"
Partial Public Class MainWindow

#Region "Hex Methods for Mouse manipulation"

    Public Function HexZGetFName(id As Integer, Mode As Integer) As String
        'GIVEN THE ID THIS RETURNS THE FULL NAME OF CALL
        'MODE 1=MANUAL MVT 2=CALL

        Dim Ans As String
        Ans = ""

        ' Several ids share one name. Unmatched ids give "UNKNOWN", and any mode other than 1 or 2
        ' gives an empty string.
        On Error Resume Next

        Select Case Mode

            Case 1
                Select Case id
                    Case 5, 95 : Ans = "BACK TO BACK"
                    Case 7, 165, 79 : Ans = "RH 2-FACED LINE"
                    Case 8, 166, 80 : Ans = "LH 2-FACED LINE"
                    Case 25, 67 : Ans = "FACING"
                    Case 32, 58 : Ans = "RH WAVE"
                    Case 42, 59 : Ans = "LH WAVE"
                    Case 105, 202 : Ans = "RH DIAMOND"
                    Case 106, 203 : Ans = "LH DIAMOND"
                    Case 113, 97, 27 : Ans = "RH BOX CIRCULATE"
                    Case 114, 98, 26 : Ans = "LH BOX CIRCULATE"
                    Case 133 : Ans = "RH MINI WAVE"
                    Case 135 : Ans = "LH MINI WAVE"
                    Case 217, 218, 219, 220 : Ans = "WINDMILL BOX"
                    Case 263, 204 : Ans = "RH FACING DIAMOND"
                    Case 264, 205 : Ans = "LH FACING DIAMOND"
                    Case Else : Ans = "UNKNOWN"
                End Select

            Case 2
                Select Case id
                    Case 5, 95 : Ans = "BACK TO BACK"
                    Case 25, 67 : Ans = "FACING"
                    Case 28, 133 : Ans = "RH MINI WAVE"
                    Case 29, 135 : Ans = "LH MINI WAVE"
                    Case 46, 111, 118 : Ans = "TANDEM CW"
                    Case 49, 112, 126 : Ans = "TANDEM CCW"
                    Case 48 : Ans = "CPL FACING IN"
                    Case 68 : Ans = "CPL FACING OUT"
                    Case 79 : Ans = "CPL CW"
                    Case 80 : Ans = "CPL CCW"

                    Case Else : Ans = "UNKNOWN"
                End Select

            Case Else : Ans = ""
        End Select

        Return Ans
    End Function

    Private Sub HexWriteRoutine(ByVal MvID As Integer, ByVal Code As String)
        'WRITES THE COMPRESSED ROUTINE COMMAND TEXT FROM SETROUTINE IN LB ROUTINE

        Dim InsertSpot As Integer
        Dim Ans As String
        Dim AName As String
        Ans = ""
        AName = ""

        ' Any failing statement is skipped and the sub continues with the next one.
        On Error GoTo LabelExit

        Dim HBLine As String

        ' A repeated action name is replaced by three spaces, so only the first of a run of lines
        ' shows it.
        If CrtActName = LastActName Then
            HBLine = (Space(3) & CrtName)
        Else
            HBLine = (CrtActName & CrtName)
            LastActName = CrtActName
        End If

        If MvID > 1000 Then
            AName = HBLine
        Else
            ' A manual name that starts with "XXX" is shown as a "[TO]" line without the prefix.
            ' Other manual names get "MN ".
            If Mid(CrtName, 1, 3) = "XXX" Then
                AName = ("  [TO] " & Mid(CrtName, 4))
            Else
                AName = ("MN " & CrtName)
            End If
        End If

        Ans = HexSetRoutine(MvID, 0)

        Dim OldLoad As Boolean
        ' IsLoad is held true while the list is changed and set back afterwards.
        OldLoad = IsLoad
        IsLoad = True

        If MAppIns > 0 Then
            InsertSpot = LstRoutine.Items.Count
        Else
            InsertSpot = GetWriteSpot()
        End If

        If InsertSpot < 2 Then IsLoad = OldLoad : Exit Sub

        LstRoutine.Items.Insert(InsertSpot, New ListItem(CrtBeats, "", AName))


        LbBeats.Content = GetRoutineBeats(LstRoutine.Items.Count - 1)

        ' A tag of "9" clears BackList(0) once. The tag is then set to -1 so later writes leave it
        ' alone.
        If BtRoutRestore.Tag.ToString() = "9" Then BackList(0).Clear() : BtRoutRestore.Tag = "-1"

        ' Scrolling is done only when that index exists in the list.
        If LstRoutine.Items.Count > InsertSpot Then
            LstRoutine.ScrollIntoView(LstRoutine.Items(InsertSpot))
        End If
        CType(LstRoutine.Items(InsertSpot - 1), ListItem).ListItemTag = Ans
        LbRoutMsg.Visibility = Visibility.Hidden

        ' In the unlicensed version the oldest entries are removed until ten are left, and the
        ' message is shown.
        If Licensed = 0 Then
            If LstRoutine.Items.Count > 10 Then
                While LstRoutine.Items.Count > 10
                    LstRoutine.Items.RemoveAt(0)
                End While
                LbRoutMsg.Visibility = Visibility.Visible
            End If
        End If

        ' Only one entry is removed per write. Since each write adds one entry, this holds the
        ' list at 196.
        If LstRoutine.Items.Count > 196 Then LstRoutine.Items.RemoveAt(0)

        IsLoad = OldLoad

        SaveFlag(True)
        Exit Sub

LabelExit:
        Resume Next
    End Sub

    Private Function HexSetRoutine(ByVal MvID As Integer, ByVal Mode As Integer) As String
        'THIS FUNCTION SETS THE COMPRESSED CODE OF THE ROUTINE
        'MVID IS THE MASTER ID OF CALL OR MANUAL MOVES >999

        Dim directive As Boolean = True

        Dim z, ZFlagNum As Integer
        Dim Ans, Ans1 As String
        Ans = ""
        Ans1 = ""
        Dim FlagChars As String = ""
        Dim ZAct, Note As String
        ZAct = ""
        Note = ""
        Dim CFId As Integer

        On Error GoTo LabelError

        Dim temp As Integer = HexMode

        'IF ABORT THEN
        If MvID > 0 And MvID < 1000 And GrdManual.Visibility = Visibility.Visible Then
            Return MState
        End If

        If MvID = 0 And GrdManual.Visibility = Visibility.Visible Then
            Ans = ""
            'SAVE INITIAL NINE COUPLES WITH CALLED
            For z = 1 To 6
                Ans = Ans & HexGetRotNum(ExDancer(z))
                If z = 3 Then Ans = Ans & "W"
            Next

            'FOR FIGURE SAVE INITIAL PARAMETERS
            For z = 1 To 6
                ' Positions are stored in hundreds and truncated to two digits, so 1550 is stored
                ' as "15" and read back as 1500. The stored value must be below 10000.
                Ans = Ans & Format(Int(ExFrames(273, z, 0) / 100), "00")
                Ans = Ans & Format(Int(ExFrames(273, z, 1) / 100), "00")
                Ans = Ans & Format(ExFrames(273, z, 2), "00")
            Next

            If Mid(CrtName, 1, 3) = "XXX" Then
                CrtName = Mid(CrtName, 4)
            End If

            If Len(CrtName) > 15 Then CrtName = Mid(CrtName, 1, 15)
            ' Cutting the name to 15 and padding it to 15 keeps the beats at a fixed place. The
            ' manual line is 6 states + "W" + 36 position digits + 15 + 2 = 60 characters.
            Ans = Ans & (CrtName).PadRight(15)

            Ans = Ans & Format(CrtBeats, "00")

            Return Ans
        End If

        ' The call id is the thousands part of MvID, so 12345 is written as "012".
        CFId = Int(MvID / 1000)

        'SETUP THE ID OF THE CALL<------------------------
        Ans = Format(CFId, "000")


        Select Case temp
            Case Is < 3
                'ADD SHAPE FEATURES OF FORMATION
                Ans = Ans & "H" & Format(HexForm, "000") & Format(CTForm, "000") & temp

                'ADD SPECIFIC CALL IDENTIFIER
                Select Case temp
                    Case Is < 2 : Ans = Ans & ActCode & "R" & HexState
                    Case Else : Ans = Ans & CTCode & "R" & HexState
                End Select

            Case 3

                Ans = Ans & "C" & Format(HexForm, "000") & Format(CTForm, "000") & temp & CTCode
                Ans = Ans & "R" & HexState

            Case 4, 5
                Select Case HexZStarted

                    Case False
                        'ADD SHAPE FEATURES OF FORMATION
                        Ans = Ans & "H" & Format(HexForm, "000") & Format(CTForm, "000") & temp

                        'ADD SPECIFIC CALL IDENTIFIER
                        Ans = Ans & ActCode & "R" & HexState

                    Case True

                        Ans = Ans & "Z" & HexMode

                        ' Z line: id, "Z", mode, flag, a four-digit zone number, then two
                        ' 21-character text fields and an 8-character label.
                        Ans = Ans & If(HexACol(19) = 2, "1", "0")

                        '-------------REVERSE ZONES SECTION-------------------

                        z = 0
                        ' Only twelve Z columns are stored: 1 and 2 are skipped by jumping to 3,
                        ' and 6 and 14 by stepping past them, giving columns 0,3,4,5,7 to 13 and
                        ' 15 in that order.
                        Do
                            Select Case z
                                Case 1 : z = 3
                                Case 6, 14 : z += 1
                            End Select

                            Ans1 = If(HexZCol(z) = 2, "1", "0")

                            FlagChars = FlagChars & Ans1

                            z += 1

                        Loop Until z > 15

                        ZFlagNum = 0
                        ' The flag string becomes a number with character n worth 2^(n-1). If the
                        ' first and third characters are "1" the value is 1 + 4 = 5, stored as
                        ' "0005". The largest value, 4095, still fits four digits.
                        If Mid(FlagChars, 1, 1) = "1" Then ZFlagNum = 1

                        For z = 2 To Len(FlagChars)
                            If Mid(FlagChars, z, 1) = "1" Then ZFlagNum = ZFlagNum + CInt(2 ^ (z - 1))
                        Next

                        'STORE THE DECIMAL NUMBER AS PER Z CALL FORMAT
                        Ans = Ans & Format(ZFlagNum, "0000")

                        'EXTRA INFORMATION IN THE Z FORM?
                        If HexZFormLab4.Tag.ToString <> "" Then
                            Ans1 = Mid(HexZFormLab4.Tag.ToString, 1, 21).PadRight(21)
                        Else
                            Ans1 = Space(21)
                        End If

                        'APPLY THE CONTENT OF ZFORMLAB4
                        Ans = Ans & Ans1

                        If HexZFormLab5.Tag.ToString <> "" Then
                            Ans1 = Mid(HexZFormLab5.Tag.ToString, 1, 21).PadRight(21)
                        Else
                            Ans1 = Space(21)

                        End If

                        'APPLY THE CONTENT OF ZFORMLAB5
                        Ans = Ans & Ans1

                        'CONTENTS OF HEXZLABELX
                        Ans = Ans & HexZLabelX.Tag.ToString.PadRight(8)

                        Return Ans
                End Select
        End Select

        ' The H and C line has fixed offsets that HexInitRoutine reads back: id 1-3, letter 4,
        ' HexForm 5-7, CTForm 8-10, mode 11, code 12-15, "R" 16, HexState 17-22, "T" 23, indices
        ' 24-27, Flipped 28, SelArr 29, CTFlip 30, CTArr 31, flag 32, "A" 33, colours 34-49, label
        ' 50-54, HexShad 55-57, CTShad 58-60.
        Ans = Ans & "T"

        For z = 1 To 4
            ' Each index must take one character to keep those offsets, so 10 to 12 are written as
            ' A to C.
            Select Case CTIndices(z)
                Case 12 : Ans = Ans & "C"
                Case 11 : Ans = Ans & "B"
                Case 10 : Ans = Ans & "A"
                Case Else : Ans = Ans & CTIndices(z)
            End Select
        Next

        ' Each of these four values must be a single character, or every later offset shifts.
        Ans = Ans & Flipped & SelArr & CTFlip & CTArr

        Ans = Ans & If(HexACol(19) = 2, "1", "0")

        ' DUO COLOUR CODE OF ACTIVE COLUMN GOES HERE
        ' 0=none 1=COLUMN [A] 2=COLUMN [C] 3=BOTH
        ' THIS COMES FROM HEXACOL() AND HEXCCOL()
        ' THIS ADDS EXTRA 16 CHARACTERS

        FlagChars = ""

        For z = 0 To 15
            Ans1 = "0"
            If HexACol(z) = 2 And HexCCol(z) = 2 Then
                Ans1 = "3"
            Else
                If HexACol(z) = 2 Then Ans1 = "1"
                If HexCCol(z) = 2 Then Ans1 = "2"
            End If

            FlagChars = FlagChars & Ans1
        Next z

        Ans = Ans & "A" & FlagChars

        'EXTRA INFORMATION IN THE HEX FORM

        Ans = Ans & HexCLab17.Content.ToString.PadRight(5) & Format(HexShad, "000") & Format(CTShad, "000")

        Return Ans

LabelError:
        Resume Next
    End Function

    Private Sub HexInitRoutine(ByVal LInd As Integer)
        Dim OldMLoad As Boolean

        'THIS INITIALISES A HEXAGONAL CALLERROUTINE 

        Dim Ans As String
        Ans = ""
        Dim Ans1 As String
        Dim z As Integer
        Dim FacingNum As Integer
        Dim RotN As String
        RotN = ""
        Dim dType As Integer
        Dim LineMode As Integer
        Dim SavedHexMode As Integer
        OldMLoad = False

        On Error GoTo LabEnd

        If MsgCode <> 98765 Then Call RunOn(False)
        GrdModules.Visibility = Visibility.Hidden

        If LInd < 0 Then Exit Sub

        'IF EMPTY RETURN TO CALLER THROUGH GRDACT
        Ans = CType(LstRoutine.Items.Item(LInd), ListItem).ListItemTag.ToString
        ' An empty or blank tag leaves all state unchanged.
        If Trim(Ans) = "" Then Exit Sub

        '-------------------------------------------------------------------
        'THIS INITIATES A Z CALL & INTERCEPTS EITHER Z OR 224
        '-------------------------------------------------------------------
        If Mid(Ans, 4, 1) = "Z" Then
            HexZInitRoutine(LInd)

            If MRun = False And MLoad = False And RMode <> 1 Then
                For z = 1 To 12
                    ExFrames(0, z, 0) = VLeft(z)
                    ExFrames(0, z, 1) = VTop(z)
                    ExFrames(0, z, 2) = VTag(z) - ExDancer(z) * 100
                Next

                Exec = 0
                OrientTolerance = False
                CStep = 0
                Call DrawSquare()

            End If
            Exit Sub
        End If

        '-------------------------------------------------------------------
        'THIS INITIATES A W CALL
        '-------------------------------------------------------------------

        If Mid(Ans, 4, 1) = "W" Then
            ' The state characters are on either side of the "W" at position 4.
            HexState = Mid(Ans, 1, 3) & Mid(Ans, 5, 3)

            For z = 1 To 6
                'NINE COUPLE SETUP
                RotN = HexGetRotName(Mid(HexState, z, 1))
                ExDancer(z) = Mid(RotN, 1, 2)
                VLeft(z) = CInt(Mid(Ans, (z * 6) + 2, 2)) * 100
                VTop(z) = CInt(Mid(Ans, (z * 6) + 4, 2)) * 100
                FacingNum = Mid(Ans, z * 6 + 6, 2)

                'SETUP TAGS
                VTag(z) = Mid(RotN, 1, 2) & Format(FacingNum, "00")
                ExDancer(z + 6) = Right(RotN, 2)
                ' Only six dancers are stored. Each opposite dancer is placed at 6400 minus the
                ' stored position.
                VLeft(z + 6) = 6400 - VLeft(z)
                VTop(z + 6) = 6400 - VTop(z)

                ' The opposite tag is the stored value plus 16, wrapped below 32, so 20 becomes 4.
                FacingNum = FacingNum + 16
                If FacingNum > 31 Then FacingNum = FacingNum - 32

                VTag(z + 6) = Right(RotN, 2) & Format(FacingNum, "00")
            Next

            WStart() 'TAKES OVER HERE

            Exit Sub
        End If

        ' CALL MANUON() TO TURN ALL BUTTON PANELS OFF
        Call ManOn(False)

        HexShad = Mid(Ans, 55, 3)
        CTShad = Mid(Ans, 58, 3)

        Select Case Mid(Ans, 4, 1)
            Case "H"

                LineMode = Mid(Ans, 11, 1)

                ' Modes 4 and 5 written before the Z construction started are saved as H lines.
                ' They are loaded in mode 0, and SavedHexMode reopens the Z construction afterwards.
                If LineMode > 3 Then
                    'CONVERTS POINTS TO CALLING MODE
                    SavedHexMode = LineMode
                    HexMode = 0
                    LineMode = 0
                End If

                HexForm = Mid(Ans, 5, 3)

                'SET THE DANCER NUMBER TO THE ACTIVE DANCER
                If LineMode < 2 Then
                    ActCode = Mid(Ans, 12, 4)
                Else
                    CTCode = Mid(Ans, 12, 4)
                End If

                HexState = Mid(Ans, 17, 6)

                Flipped = Mid(Ans, 28, 1)
                HexSetFasrLabs("F")

                'SET THE STATES OF THE ARROWS FOR EACH DANCER
                Call HexArkySet(False)
                ' The second call is made only when the flag written from HexACol(19) is "1".
                If Mid(Ans, 32, 1) = "1" Then Call HexArkySet(False)

                'SET THE COLUMN [A] and [C] COLOUR CODES
                Ans1 = Mid(Ans, 34, 16)

                'SET THE COLUMN [C] LABEL
                HexCLab17.Content = Trim(Mid(Ans, 50, 5))

                Dim ds As New DataSet
                Dim CmdText As String = ""

                'GET RECORD
                CmdText = "SELECT FormID, ArrCode FROM HexForms WHERE FormID = ?;"

                Dim dataAdpt As New OleDbDataAdapter(CmdText, Connection)
                dataAdpt.SelectCommand.Parameters.AddWithValue("@FormID", HexForm)

                'FILL DATASET WITH TABLE CALLS
                dataAdpt.Fill(ds, "Forms")

                ' With Resume Next, a FormID that has no row makes this line fail and be skipped,
                ' so the rotation state is left as it was.
                Call HexSetRotState(ds.Tables("Forms").Rows(0).Item(1).ToString)
                Call SelectForm(HexForm)

                'SHOW STATES OF ALL DANCERS
                If MLoad = True Then OldMLoad = True
                MLoad = True
                Call HexShowState(Ans1, 0)
                MLoad = OldMLoad
                If SavedHexMode > 0 Then
                    For z = 1 To 12
                        VLeft(z) = ExFrames(0, z, 0)
                        VTop(z) = ExFrames(0, z, 1)
                        VTag(z) = ExDancer(z) * 100 + ExFrames(0, z, 2)
                    Next
                    Call MarkAsActive(False)
                    HexMode = 0
                    Call HexZStart()
                    Call HexSActClick(SavedHexMode, False)

                    For z = 0 To 15
                        Select Case Mid(Ans1, z + 1, 1)
                            Case "2", "3" : SetLabCol("HexCLab", z, 2)
                        End Select
                    Next

                    'SET CTCODE OF THIS CALL
                    CTCode = HexCTGetCode()

                    Call SyncZoneLabels()

                    'WRITE THE LISTING AND EXIT
                    Call ListCalls(0)

                    Exit Sub
                End If

                '===================================================================
                'THIS BIT CONVERTS HEXMODE TO CONSTRUCT MODE
                'THAT IS  >1 WHEN GRDCTLAB HAS ACTIVE DANCERS BUT HEXMODE=0
                'USED FOR EDITING CALLS WHEN RESULT IS 1

                If LineMode > 0 Then
                    Call HexCTSet()
                    If HexMode = 1 And LineMode = 2 Then
                        HexMode = 2
                        HexZOn(0)
                        GrdCTActives.Visibility = Visibility.Visible
                        'ENSURE ALL DANCERS ARE AVAILABLE FOR SELECTION
                        If HexCCol(16) = 0 Then HexCCol(16) = 1
                        ' Must-use marks are dropped to can-use before the actives are collected.
                        ' The saved codes "2" and "3" then set them back, so the code built next
                        ' includes them.
                        For z = 0 To 15
                            If HexCCol(z) = 2 Then HexCCol(z) = 1
                        Next
                        'GET ACTIVE DANCERS AND POPULATE CTCODE
                        HexCTGetActives()
                        'REBUILD CTCODE WITH NEW ACTIVES
                        For z = 0 To 15
                            Select Case Mid(Ans1, z + 1, 1)
                                Case "2", "3" : HexCCol(z) = 2
                            End Select
                        Next

                        'IMPORTANT!! CONVERTS THE CALL TO BE A Z
                        CTCode = HexCTGetCode()

                        '====================================================================

                        Call HexSyncLabs("")

                        'WRITE THE LISTING AND EXIT
                        Call ListCalls(0)

                        Call DrawSquare()

                        Exit Sub
                    End If

                    'WRITES THE LISTING
                    Call ListCalls(0)
                    Call CheckOuts(HexForm)
                    Exit Sub
                End If

                'WRITES THE LISTING
                Call ListCalls(0)

                Call CheckOuts(HexForm)
            Case "C"

                HexMode = Mid(Ans, 11, 1)
                HexForm = Mid(Ans, 5, 3)
                Flipped = Mid(Ans, 28, 1)
                CTForm = Mid(Ans, 8, 3)
                CTFlip = Mid(Ans, 30, 1)
                CTArr = Mid(Ans, 31, 1)

                'SET THE STATES OF THE ARROWS FOR EACH DANCER
                Call HexArkySet(False)
                If Mid(Ans, 32, 1) = "1" Then Call HexArkySet(False)

                HexState = Mid(Ans, 17, 6)

                'SET THE DANCER INDECES FOR EACH DANCER
                RotN = Mid(Ans, 24, 4)

                For z = 1 To 4
                    dType = HexGetDancer(Mid(RotN, z, 1))
                    CTIndices(z) = dType
                    dType = dType + 6
                    ' The opposite dancer is six places on, wrapping within 1 to 12, so 9 pairs
                    ' with 3.
                    If dType > 12 Then dType -= 12
                    CTIndices(z + 4) = dType
                Next

                'SET THE COLUMN [A] COLOUR CODE
                Ans1 = Mid(Ans, 34, 16)


                'SET THE SHADDOW
                If HexShad = 0 Then HexCCol(16) = 0

                'SET THE COLUMN [C] LABEL
                HexCLab17.Content = Trim(Mid(Ans, 50, 5))

                'SET THE CT LABEL CONTENTS
                HexCTShowState()

                'GET ACTIVE DANCERS AND POPULATE CTCODE
                Call HexCTGetActives()

                'ENSURE ALL DANCERS ARE AVAILABLE FOR SELECTION
                For z = 0 To 15
                    If HexCCol(z) = 2 Then HexCCol(z) = 1
                Next

                'REBUILD CTCODE WITH NEW ACTIVES
                For z = 0 To 15
                    Select Case Mid(Ans1, z + 1, 1)
                        Case "2", "3" : HexCCol(z) = 2
                    End Select
                Next

                Call HexSyncLabs("C")

                CTCode = HexCTGetCode()


                'SET COLUMN [C] BASED ON CTCODE
                Call HexCTSetActMark()

                'WRITES THE LISTING
                Call ListCalls(0)
                ' Redrawing is skipped while running or when RMode is 1.
                If MRun = False And RMode <> 1 Then
                    Exec = 0
                    OrientTolerance = False
                    CStep = 0
                    Call DrawSquare()
                End If
        End Select
        Exit Sub

LabEnd:
        Resume Next
    End Sub

#End Region

End Class
#End Region
