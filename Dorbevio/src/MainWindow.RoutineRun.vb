Option Strict Off
Imports System
Imports System.IO
Imports System.IO.Ports
Imports System.Net.Sockets
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Shapes
Partial Public Class MainWindow
    Inherits System.Windows.Window

    'This file contains the routine/sequence support functions

    ''' <summary>
    ''' TWO-WAY CONVERSION. AN EMPTY ROTACT ENCODES THE CURRENT COLUMN AND ROT/PLACE STATE AS 4
    ''' LETTER CODES. ANY OTHER VALUE IS DECODED BACK INTO 4 ACT CHARACTERS FOLLOWED BY 2-DIGIT
    ''' COLUMN NUMBERS. ERRORS ARE SKIPPED, SO BAD INPUT JUST LEAVES "0" SLOTS.
    ''' </summary>
    Public Function GetRotAct(ByVal RotAct As String) As String
        Dim Ind As Integer
        Dim iPtr As Integer
        Dim iLen As Integer
        Dim SeqPos As String
        Dim RotByte As String
        Dim RotCode As String
        Dim Rot1 As Integer
        Dim RCnt As Integer
        Dim PlacePos As Integer
        Dim PCnt As Integer
        Dim FndActs As String
        Dim TmpRot As String
        Dim StrOrd As String
        Dim ActByte As String

        ' EACH 3-CHARACTER ENTRY IS A LETTER CODE FOLLOWED BY THE 2-DIGIT PAIR IT STANDS FOR.
        ' ENCODING MATCHES THE PAIR, DECODING MATCHES THE LETTER.
        StrOrd = "A10B20C30D40E11F21G31H41I12J22K32L42M13N23O33P43Q14R24S34T44U15V25W35X45Y16Z26#36%46"
        RotByte = "00000000"

        ActByte = "0000"
        RotCode = ""

        On Error Resume Next
        Select Case RotAct

            Case ""
                For Ind = 1 To 16
                    If ActCol(Ind) = 2 Then
                        Select Case Ind
                            ' COLUMNS 1-6, 7-10, 11-12 AND 13-16 FORM FOUR GROUPS, EACH STORED AS
                            ' ONE DIGIT RELATIVE TO ITS GROUP. COLUMN 9 IS STORED AS 3. IF TWO
                            ' COLUMNS IN A GROUP ARE SET, THE HIGHER ONE WINS.
                            Case Is < 7 : Mid(RotByte, 2, 1) = Ind
                            Case Is < 11 : Mid(RotByte, 4, 1) = Ind - 6
                            Case Is < 13 : Mid(RotByte, 6, 1) = Ind - 10
                            Case Is < 17 : Mid(RotByte, 8, 1) = Ind - 12
                        End Select
                    End If
                Next Ind
                'ROTATIONS ARE 1-16 SINCE THEY CORRESPOND TO COLUMN NUMBERS
                Mid(RotByte, 1, 1) = RotB
                Mid(RotByte, 3, 1) = RotG
                Mid(RotByte, 5, 1) = BPlace
                Mid(RotByte, 7, 1) = GPlace
                'ONLY NEED 4 ACTS
                RotAct = "0000"
                PCnt = 0
                For Ind = 1 To 7 Step 2
                    RotCode = Mid(RotByte, Ind, 2)
                    PCnt = PCnt + 1
                    'LOOK UP CODE FOR EACH ROT IN SEQUENTIAL POSITION
                    For iPtr = 2 To Len(StrOrd) - 1 Step 3
                        If Mid(StrOrd, iPtr, 2) = RotCode Then Mid(RotAct, PCnt, 1) = Mid(StrOrd, iPtr - 1, 1)
                    Next iPtr
                Next Ind
                GetRotAct = RotAct
                Exit Function
            Case Else
                ActByte = "0000"
                PCnt = 0
                RotByte = ""
                For Ind = 1 To 4
                    RotCode = Mid(RotAct, Ind, 1)
                    PCnt = PCnt + 1
                    For iPtr = 1 To Len(StrOrd) - 2 Step 3
                        If Mid(StrOrd, iPtr, 1) = RotCode Then
                            'SAVE THE ACT TEXT
                            Mid(ActByte, PCnt, 1) = Mid(StrOrd, iPtr + 1, 1)
                            'PICK UP THE ROT # FROM THE ACT CODE STRING AND THROW AWAY THE POS VALUE
                            Rot1 = Mid(StrOrd, iPtr + 2, 1)
                            ' A ZERO COLUMN DIGIT ADDS NOTHING, SO THE ROTATION PART CAN BE 0 TO 8
                            ' CHARACTERS LONG. CALLERS CANNOT ASSUME A FIXED LENGTH.
                            If Rot1 > 0 Then
                                'BUILD THE ROTATION STRING (INCLUDE LEADING 0 SO STRING IS ALWAYS 2 CHARACTERS PER ROW)
                                Select Case PCnt
                                    Case 1
                                        RotByte = RotByte & Format(Rot1, "00")
                                    ' THESE OFFSETS UNDO THE GROUPING ABOVE. DIGIT 3 IN SLOT 2
                                    ' BECOMES "09", AND DIGIT 2 IN SLOT 4 BECOMES "14".
                                    Case 2 : RotByte = RotByte & Format(Rot1 + 6, "00")
                                    Case 3 : RotByte = RotByte & Format(Rot1 + 10, "00")
                                    Case 4 : RotByte = RotByte & Format(Rot1 + 12, "00")
                                End Select
                            End If
                        End If
                    Next iPtr
                Next Ind
                ' RESULT IS 4 ACT CHARACTERS THEN THE VARIABLE-LENGTH ROTATION STRING.
                GetRotAct = ActByte & RotByte

        End Select

    End Function

    ''' <summary>
    ''' READS FIXED POSITIONS 8, 12-16 AND 18 OF A ROUTINE STRING. ERRORS ARE SKIPPED, SO IMMUNE IS
    ''' ALWAYS CLEARED AT THE END.
    ''' </summary>
    Private Sub SetFasrFromRoutine(ByVal RStr As String)

        Dim FInd As Integer

        'GET FASR INFO FROM TEXT BLOCK
        'SUPPRESS EVENTS DURING THIS KIND OF LOAD
        On Error Resume Next
        Immune = True
        'SET TURNS BY BUTTONS (TURNS DON'T AFFECT 3/4)
        FInd = Mid(RStr, 8, 1)
        ' DIGITS 1 AND 2 BOTH GIVE R CLICK 1.
        If FInd = 1 Then FInd = 2
        FasrClick("R", FInd - 1, True)
        FInd = Mid(RStr, 12, 1)
        FasrClick("S", FInd, True)
        FInd = Mid(RStr, 13, 1)
        ' THE SECOND S DIGIT IS OFFSET BY 2, SO IT ADDRESSES DIFFERENT S BUTTONS FROM POSITION 12.
        FasrClick("S", FInd + 2, True)
        FInd = Mid(RStr, 14, 1)
        FasrClick("B", FInd, True)
        FInd = Mid(RStr, 15, 1)
        FasrClick("G", FInd, True)
        FInd = Mid(RStr, 16, 1)
        FasrClick("F", FInd, True)
        If Mid(RStr, 18, 1) = 1 Then ActCol(17) = 2 Else ActCol(17) = 1
        Immune = False

    End Sub

    ''' <summary>
    ''' LINE LIND IS THE CUE AND LINE LIND+1 HOLDS THE CALL DATA. ANY FAILING STATEMENT IS SKIPPED
    ''' THROUGH REJCALL. IF THE LIST READ FAILS, SEQPOS STAYS EMPTY AND ONLY MLOAD IS CLEARED.
    ''' </summary>
    Private Sub RunRoutine(ByVal LInd As Integer)

        'OPEN SELECTED CALL FROM ROUTINES LISTBOX
        'INDEX IS PASSED SAME AS NEXTCALL, BUT CALLER WILL BE LSTROUTINE AND EXEC HAS SPECIAL VALUE (DO NOT ADD TO STACK)

        Dim FormNum As Integer, GenNum As Integer, ItnNum As Integer, Rotations As Integer, RSym As Integer, FndActs As String
        Dim ManCue As Boolean, iPtr As Integer, SeqPos As String, Conv As Boolean, IsOn As Boolean, SymCall As Integer
        Dim OldGT As Integer, OldFRS As Integer, RotBuf As Integer, OpLen As Integer, Speed As Integer, YVal As Integer
        Dim FlipByte As Integer, Handle As String, Dist As String, CSel As String, RCol As String, XVal As Integer
        Dim RHVal As Boolean, M3Val As Boolean, RSens As Integer, SMov As Integer, AselPtr As Integer, RType As String
        Dim Cpl As Integer, Cent As Integer, Act As String, FLocal As Integer, RTic As Integer
        Dim RDat As String, RVis As Boolean, Venus As Boolean, Ind As Integer, RSpeed As Boolean
        Dim Extract As Integer, iEnd As Integer, JLoad As Boolean, JVar As Boolean
        Dim WVar As Integer, FVar As Integer, TVar As Integer, DVar As Integer, STick As Integer, SLock As Boolean
        Dim CSwap As Integer, SVar As Integer, ActH As Integer, ActHD As Integer, TBuf As Integer
        Dim RecStart As Boolean, CGen As Boolean, CEdit As Boolean

        On Error GoTo RejCall
        FlowInd = LInd + 1
        CrtBeats = LstRoutine.Items(LInd + 1).ListItemID
        SeqPos = LstRoutine.Items(LInd).ListItemTag.ToString

        Select Case Trim(SeqPos)

            Case "" 'IF NULL STRING THEN SKIP
                GoTo NEXTCALL

            Case Else
                'CALL ID FOR RUN IS ALWAYS ON NEXT LINE
                Select Case Mid(LstRoutine.Items(LInd + 1).ListItemTag.ToString, 4, 1)
                    Case "W"
                        SetActsFromCode("0000")
                        SeqPos = LstRoutine.Items(LInd + 1).ListItemTag.ToString
                        ' BEATS ARE AT POSITIONS 49-50. "08" GIVES CALLLEN 32.
                        CrtBeats = Mid(SeqPos, 49, 2)
                        CallLen = CrtBeats * 4
                        Exec = 13
                        ExTimer.Tag = SeqPos
                        ExStart()
                        Exit Sub

                    Case ".", "*"
                        If Mid(SeqPos, 4, 1) = "W" Then
                            ManOn(False)
                            SeqPos = LstRoutine.Items(LInd + 1).ListItemTag.ToString
                            Select Case Mid(SeqPos, 17, 1)
                                Case "G", "T" : GSwap = 1
                                Case Else : GSwap = 0
                            End Select
                            SetFasrFromRoutine(SeqPos)
                            ' SELARR 2 GIVES ACTCODE 3000.
                            ActCode = (SelArr + 1) * 1000
                            ' "012" AND "034" GIVE ACTH 12034, WITH THE CALL NUMBER IN THE
                            ' THOUSANDS AND THE FORM IN THE LOW 3 DIGITS.
                            ActH = Mid(SeqPos, 1, 3) * 1000 + Mid(SeqPos, 5, 3)
                            FormNum = Mid(SeqPos, 5, 3)
                            SelectForm(FormNum)
                            SquForm = FormNum
                            ReviseArr(FormNum, True)
                            MLoad = True
                            ' MRUN IS SAMPLED HERE, BEFORE SHOWSTATE, SO RUNON FOLLOWS THE RUN
                            ' STATE AS IT WAS ON ENTRY.
                            If MRun Then RecStart = True
                            ShowState(0, 2)
                            SetActsFromCode(ActCode)
                            If RecStart Then RunOn(True)
                            ' MLOAD IS CLEARED BEFORE THE TIMER RESTARTS, SO THE NEXT TICK DOES
                            ' NOT SEE A LOAD IN PROGRESS.
                            MLoad = False
                            If MRun Then RoutTimer.Start()
                            Exit Sub
                        End If

                    Case Else
                        If LstRoutine.Items(LInd + 1).ListItemTag.ToString = "" Then
                            'Routine string for mancall hasn't been filled yet, can't run until it is
                            Exit Sub
                        End If
                End Select
        End Select

NEXTPASS:
        ' A "C" AT POSITION 19 SENDS THE DECODED CALL TO INITROUTINE INSTEAD OF NEXTCALL.
        If Mid(SeqPos, 19, 1) = "C" Then CGen = True
        Select Case Mid(SeqPos, 4, 1)

            Case ".", "*", "N", "E"  'VALID CALL
                If ZMode > 0 And ZMode < 5 Then ZReset()
                'SEE IF PLAYER IS DOING SOMETHING ELSE OVER CURSOR POS
                If AsymIsOn() Or GrdAsym.Visibility = Windows.Visibility.Visible Then YOpen(0)
                Act = Mid(SeqPos, 8, 4)
                ' N AND E ENTRIES ARE 4 CHARACTERS SHORTER HERE, SO THE ROTATION AND FLAG READS
                ' MOVE FROM 17/18 TO 13/14.
                If Mid(SeqPos, 4, 1) = "N" Or Mid(SeqPos, 4, 1) = "E" Then Extract = 4
                Select Case Mid(SeqPos, 17 - Extract, 1)
                    Case "2", "4", "6", "8"
                        'IF EVEN ROTATION AND ACTMOVE CALL IS 1/3 THEN CHANGE 1/3 TO 2/4 BEFORE EXECUTION
                        Select Case Mid(Act, 2, 1)
                            Case "1" : Mid(Act, 2, 1) = "2"
                            Case "2" : Mid(Act, 2, 1) = "1"
                        End Select
                    Case "G", "T" : GSwap = 1
                    Case Else : GSwap = 0
                End Select
                SetActsFromCode(Act)
                FasrClick("R", Mid(SeqPos, 8, 1) - 1, True)
                If Mid(SeqPos, 18 - Extract, 1) = 1 Then ActCol(17) = 2 Else ActCol(17) = 1
                'FOR BLANK OR BEAT THEN GO TO NEXT CODE - OTHERWISE EXECUTE THE CALL TO FASRFORM
                FormNum = Mid(SeqPos, 5, 3)
                If CGen = False Then
                    ActCode = GetActCode(FormNum)
                    ' ONLY CASE ELSE EXISTS, SO THIS ALWAYS RUNS.
                    Select Case Mid(SeqPos, 1, 3)
                        Case Else
                            GenNum = Mid(SeqPos, 1, 3)
                            ' CALL 45 ON FORM 120 GIVES ACTH 45120.
                            ActH = (GenNum * 1000) + FormNum
                    End Select
                End If
            Case "Z"    'SELECTED DANCERS ACTION IS BEING TAKEN AND TRANSFORMED/ DROPPED DOWN TO A NORMAL CALL
                FndActs = "Selected Dancers "
                ' A 4 AT POSITION 5 MEANS THE ORIGINAL CALL WAS CHANGED, AND THE CHANGED CALL
                ' NUMBER IS READ FROM POSITIONS 14-16.
                If Mid(SeqPos, 5, 1) = 4 Then CEdit = True
                ZInitMod(LInd)
                If CEdit Then
                    YZMCheck.Visibility = Windows.Visibility.Visible
                    If YZMCheck.IsChecked Then ZModeLabel.Visibility = Windows.Visibility.Visible Else ZModeLabel.Visibility = Windows.Visibility.Hidden
                    ActH = Mid(SeqPos, 14, 3) * 1000 + ZForm
                    ZCall(ActH)
                End If
                Select Case ZMode
                    Case 0 'SHOULD NOT BE ABLE TO GET HERE
                        ' GENNUM IS STILL 0 HERE, SO NEXTCALL ONLY CLEARS MLOAD.
                        GoTo NEXTCALL
                    Case 1, 3
                        'SELECTED EXTRACTION OR MODIFIED 1/3 - NO CONV CALL SHOULD BE CREATED HERE
                        'EXTRACTION WITHOUT CONV CALL REQUIRES EXISTING FORM CODE TO ALLOW CALL COMPLETION PROCESS TO TAKE PLACE
                        Select Case CEdit
                            Case False
                                ActH = Mid(SeqPos, 1, 3) * 1000 + ZForm
                            Case True
                                ActH = Mid(SeqPos, 1, 3) * 1000 + MForm
                        End Select
                    Case 2 'CONV CALL MUST BE CREATED HERE (PUT FORMNUM TO ZCONV - SAME AS MCONV)
                        ActH = Mid(SeqPos, 1, 3) * 1000 + MForm
                End Select
                ' DROPS THE FORM PART, SO 45120 GIVES 45.
                GenNum = Int(ActH / 1000)
            Case Else   'ANY MODE OTHER THAN 0-2 SHOULD RESET SELECTION OF DANCERS
                If ZMode > 0 And ZMode < 5 Then ZReset()
                ' ASYM CODES ARE NUMBERED FROM 100, SO 100 REGISTERS INDEX 0.
                RSym = Mid(SeqPos, 7, 3)
                'USE CDEF SET BY USER FOR RUNNING ASYMM CALL (DEFAULT IS ALWAYS 100)
                YRegNme(RSym - 100, 2)
                FndActs = "Asymmetric "
                Select Case Mid(SeqPos, 11, 1)
                    Case "#"
                        'IF LOADED 1/4 MOVE IS BLANK THEN DISPLAY MOVES 1-3 USING ASYM ACTIVE OPCODES FOR CALL - OTHERWISE DO NOCLICKS
                        SetActsFromCode("0000")
                        SymCode = Mid(SeqPos, 7, 4)
                        YClick(Mid(SeqPos, 10, 1))
                    Case Else
                        'CURRENT USER DATA IN OPCODES WILL BE TRANSLATED TO BUTTON CLICKS AS FOR SYM CALLS
                        Select Case Asc(Mid(SeqPos, 17, 1))
                            ' LETTERS (ABOVE ASCII 64) ARE FLIP CODES. DIGITS GO TO THE F BUTTON.
                            Case Is > 64 : YSetFlip(Asc(Mid(SeqPos, 17, 1)))
                            Case Else : FasrClick("F", Mid(SeqPos, 17, 1), True)
                        End Select
                        SetActsFromCode("0" & Mid(SeqPos, 10, 3))
                        FormNum = Mid(SeqPos, 4, 3)
                        ActCode = "1" & Mid(SeqPos, 10, 3)
                End Select
                ' THE FIRST SIX CHARACTERS FORM THE WHOLE HANDLE. "045120" GIVES ACTH 45120 AND
                ' GENNUM 45.
                ActH = Mid(SeqPos, 1, 6)
                GenNum = Int(ActH / 1000)
        End Select

        If CGen Then
            ' THE NEGATIVE INDEX IS HOW THIS PATH CALLS INITROUTINE.
            InitRoutine(LInd * -1)
            ZMode = 5
            Exec = 9
            MLoad = True
            CMInitCall()
            Exit Sub
        End If

NEXTCALL:
        ' 998 AND 999 ARE MATCHED BEFORE THE RANGE CASES. WHEN ZENDFORM OR ZTRANSFORM FAILS, IT
        ' ONLY BEEPS.
        Select Case GenNum
            Case 0 : MLoad = False
            Case 998
                'RETURN TO TOP OF SCREEN IF IN SEL MODE, OTHERWISE DO NOTHING SINCE AT TOP ALREADY
                ZEnd = ZForm : MEnd = MForm
                If Not ZEndForm() Then VBeep(1)
            Case 999  'TRANSFORM - ENDS WITH THIS FORM
                ZEnd = ZForm : MEnd = MForm
                If Not ZTransform() Then VBeep(1)
            Case Is < 991 : NextCall(ActH, "")
            ' OTHER CODES ABOVE 990 ARE REMAPPED. 995 RUNS HANDLE 985998.
            Case Is > 990
                'DO NOT RERUN INITCALL FOR YVAL IF JUST COMPLETING A CALL USING INITCALL TO LOAD STRING
                If GenNum = 997 And MInit And MRun = False And MLoad = False Then
                    MLoad = False
                    ChatBlock = True
                    LstRoutine.SelectedIndex = LInd + 2
                    ChatBlock = False
                Else
                    NextCall((GenNum - 10) * 1000 + 998, "")
                End If
        End Select
        Exit Sub

RejCall:
        ' EVERY ERROR IN RUNROUTINE RESUMES AT THE NEXT STATEMENT, SO A BAD LINE CAN RUN PARTLY.
        Resume Next

    End Sub

    ''' <summary>
    ''' USES THE SAME CUE/DATA LINE PAIR AS RUNROUTINE AND READS THE SAME FIELD POSITIONS.
    ''' </summary>
    Private Function GetSpeakFromRoutine(ByVal LInd As Integer) As String

        Dim GenNum As Integer, SpeakForm As Integer, ActS As String, SeqPos As String, GetMan As String

        GetMan = ""
        ActS = ""
        SeqPos = ""
        On Error Resume Next

        'RETURN NOTHING IF IN HEX MODE, ROUTINE ENTRY MODE, OR LOADING A CALL
        If HexMode > -1 Then Return ""
        SeqPos = LstRoutine.Items(LInd).ListItemTag.ToString

        Select Case Mid(LstRoutine.Items(LInd + 1).ListItemTag.ToString, 4, 1)

            Case "W"
                ' THE MANUAL CALL NAME IS HELD IN 18 CHARACTERS FROM POSITION 30. A BLANK NAME
                ' FALLS BACK TO "MANUAL CALL".
                GetMan = Trim(Mid(LstRoutine.Items(LInd + 1).ListItemTag.ToString, 30, 18))
                If GetMan = "" Then Return "Manual Call" Else Return GetMan

            Case ".", "*", "N", "E"  'VALID CALL

                If Mid(SeqPos, 4, 1) = "W" Then
                    'IF CUE IS MAN THEN SPEAK CURRENT SETUP IN DANCERS
                    GetMan = LstRoutine.Items(LInd + 1).ListItemTag.ToString
                    GenNum = Mid(GetMan, 1, 3)
                    ' POSITIONS 5-7 HOLD THE FORM NUMBER FOR GETSPEAK.
                    SpeakForm = Mid(GetMan, 5, 3)
                    ActS = Mid(GetMan, 8, 4)
                    Return GetSpeak(GenNum, SpeakForm, ActS)
                End If

            Case Else
                If LstRoutine.Items(LInd + 1).ListItemTag.ToString = "" Then Return ""

        End Select

        'NORMAL CALL SPEAK FROM LISTBOX ENTRY

        Select Case Mid(SeqPos, 4, 1)
            Case ".", "*", "N", "E" 'VALID CALL
                GetMan = LstRoutine.Items(LInd).ListItemTag.ToString
                GenNum = Mid(GetMan, 1, 3)
                'RUN SPEAK FROM GETMAN CALL INFO
                SpeakForm = Mid(GetMan, 5, 3)
                ActS = Mid(GetMan, 8, 4)
                Return GetSpeak(GenNum, SpeakForm, ActS)
            Case "Z" 'SELECTED DANCERS
                If Mid(SeqPos, 5, 1) = 4 Then
                    'ORIGINAL CALL CHANGED SO RUN SPEAK ROUTINE BASED ON THAT
                    GenNum = Mid(SeqPos, 14, 3)
                Else
                    'NO CHANGE SO RUN SPEAK FOR THE ORIGINAL CALL (MODIFICATIONS SHOW THAT ON SCREEN)
                    GenNum = Mid(SeqPos, 1, 3)
                End If
                Return "Selected Dancers " & CallArray(GenNum).CallName
            Case Else 'ASYM CALL
                GenNum = Mid(SeqPos, 1, 3)
                Return "Asymmetric " & CallArray(GenNum).CallName
        End Select

    End Function

    Private Sub DoNextCall()

        Dim StartInd As Integer

        StartInd = LstRoutine.SelectedIndex
        On Error Resume Next
        ' THE LIST NEEDS MORE THAN TWO LINES BEFORE IT CAN STEP. CHAT 2 NEVER ADVANCES LOCALLY.
        If LstRoutine.Items.Count > 2 Then
            Select Case Chat
                Case 2 'RUN SAME ON ALL IS DEACTIVATED
                Case Else
                    Select Case LstRoutine.SelectedIndex
                        ' THE SELECTION ONLY MOVES WHILE IT IS BETWEEN 1 AND COUNT-3, SO IT NEVER
                        ' PASSES THE SECOND-LAST LINE.
                        Case 1 To LstRoutine.Items.Count - 3
                            ChatBlock = True
                            LstRoutine.SelectedIndex = LstRoutine.SelectedIndex + 1
                            ChatBlock = False
                    End Select
            End Select
            If Chat = 1 And LstRoutine.SelectedIndex > 0 Then
                ' SENDS THE PRE-STEP INDEX PLUS ONE AS 3 DIGITS. INDEX 4 SENDS "RR005". PADRIGHT
                ' ONLY PADS, SO A NAME OVER 15 CHARACTERS LENGTHENS THE MESSAGE.
                ChatSend("RR" & Format(StartInd + 1, "000") & UserName.PadRight(15) & "XYZ")
            End If
        End If

    End Sub

    Private Sub UndoCall()

        On Error Resume Next

        ' WHILE THE STACK HAS ENTRIES AND STACKON IS FALSE, UNDO WORKS ON THE STACK AND THE LIST
        ' DOES NOT MOVE.
        If StackOn = False And StackList.Count > 0 Then
            SetStack(3)
            Exit Sub
        End If

        If LstRoutine.Items.Count > 2 Then
            ChatBlock = True
            Select Case LstRoutine.SelectedIndex
                ' WITH NOTHING SELECTED, UNDO JUMPS TO THE LAST LINE. INDEX 0 OR 1 STAYS PUT.
                Case -1 : LstRoutine.SelectedIndex = LstRoutine.Items.Count - 1
                Case Is > 1 : LstRoutine.SelectedIndex = LstRoutine.SelectedIndex - 1
            End Select
            ChatBlock = False
            If Chat = 1 Then ChatSend("WW" & Format(LstRoutine.SelectedIndex, "000") & "1303" & UserName.PadRight(15) & "XYZ")
        End If

    End Sub

    Private Sub RoutTop()

        'GO TO THE TOP OF THE ROUTINES LIST WITH NO SCROLL
        On Error Resume Next
        ' REFUSED WHILE ANYTHING IS EXECUTING, RECORDING, RUNNING OR LOADING.
        If Exec > 0 Or RMode > 0 Or MRun Or MLoad Then Exit Sub
        MLoad = False
        RoutTimer.Stop()
        ChatBlock = True
        ' INDEX 2 IS SELECTED BUT ITEM 0 IS SCROLLED INTO VIEW, SO THE HEAD OF THE LIST STAYS
        ' VISIBLE.
        If LstRoutine.Items.Count > 2 Then LstRoutine.SelectedIndex = 2
        LstRoutine.ScrollIntoView(LstRoutine.Items(0))
        ChatBlock = False
        ' THE INDEX FIELD IS ALWAYS 000 HERE.
        If Chat = 1 Then ChatSend("WW" & "0001307" & UserName.PadRight(15) & "XYZ")

    End Sub

    Public Sub RoutStop()

        'STOP RUNNING THE CURRENT ROUTINE
        On Error Resume Next
        ' A CHAT 2 SESSION ASKS FOR THE STOP WITH "LLP" INSTEAD OF STOPPING LOCALLY.
        Select Case Chat
            Case 2
                Call ChatSend("LLP" & UserName.PadRight(15) & "000XYZ")
            Case Else
                If Chat < 2 Then GrdRoutShadow.Visibility = Windows.Visibility.Hidden
                MStop = True
                ' QUEUED SPEECH IS CANCELLED SO CALL NAMES DO NOT KEEP PLAYING AFTER THE STOP.
                Synthesizer.SpeakAsyncCancelAll()
        End Select

    End Sub

    Public Sub RoutBack()
        Dim TmpCode As Integer, LInd As Integer
        Dim GetMan As String = ""

        On Error Resume Next
        If Exec > 0 Or RMode > 0 Or MRun Or MLoad Then Exit Sub
        LInd = LstRoutine.SelectedIndex
        CurrentIndex = LInd
        Select Case LInd
            Case Is < 0
                RoutFinish()
                Exit Sub
            Case Else
                ' BELOW INDEX 2 THIS READ FAILS AND IS SKIPPED. GETMAN STAYS EMPTY AND TMPCODE
                ' STAYS 0, SO REVROUT RUNS.
                GetMan = LstRoutine.Items(LInd - 2).ListItemTag.ToString
                If GetMan <> "" Then TmpCode = Mid(GetMan, 1, 3)
                Select Case TmpCode
                    ' A 997 ENTRY STEPS BACK ONE LINE ONLY. THE DRAW AND 3D SCROLL MAXIMA ARE BOTH
                    ' ZEROED.
                    Case 997
                        ChatBlock = True
                        LstRoutine.SelectedIndex = LInd - 1
                        ChatBlock = False
                        DrawScroll.Maximum = 0
                        DDDWindow.DDDScroll.Maximum = 0 'CLEAR DDD SCROLL SETTING
                    Case Else
                        RevSilent = False
                        RevRout()
                End Select
        End Select
        ' SCROLLS THREE LINES ABOVE THE OLD SELECTION SO EARLIER CALLS STAY IN VIEW.
        If LInd > 2 Then Me.LstRoutine.ScrollIntoView(LstRoutine.Items(LInd - 3))
        ' SENDS THE INDEX FROM BEFORE THE STEP BACK.
        If Chat = 1 Then ChatSend("WW" & Format(LInd, "000") & "1306" & UserName.PadRight(15) & "XYZ")
    End Sub

End Class
