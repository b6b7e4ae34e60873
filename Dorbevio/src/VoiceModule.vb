' Speech-driven control for the application: a recognizer built for the current UI culture listens
' on the default microphone, LoadCommands turns the command, module and patter lists of the voice
' window into three SRGS grammars, and the recognition handlers turn each heard phrase into
' command IDs sent to the main window or the voice window. InitVoice must run before LoadCommands,
' and LoadCommands must run again whenever the lists change, since it stops recognition, replaces
' all grammars and restarts it. The flags VoiceLoaded, Pause, EditMode and ModEdit decide whether
' a result is ignored, shown or dispatched, and CmdNames maps each ID back to its name. ToWinVoice
' is the text-keyed entry point for driving the voice window, and Play sounds a short generated
' tone.
Imports System.Speech
Imports System.Globalization
Imports System.Threading
Imports System.Speech.Recognition
Imports System.Speech.Synthesis
Imports System.Text.RegularExpressions


Module VoiceModule

    ''' <summary>
    ''' The module's only recognizer instance; its culture comes from the UI culture name when the
    ''' module's fields are first initialized, and InitVoice later reads that culture to set
    ''' VcLanguage.
    ''' </summary>
    Private recognizer As New SpeechRecognitionEngine(New _
        System.Globalization.CultureInfo(Globalization.CultureInfo.CurrentUICulture.Name))

    'VOICE COMMANDS
    Private commandsgrammar As New GrammarBuilder 'function commands
    Private callgrammar As New GrammarBuilder     'call commands   
    ''' <summary>
    ''' Read once when the module's fields are initialized, so the module must not be first used
    ''' before the application's main window exists, or Main stays Nothing.
    ''' </summary>
    Private Main As MainWindow = System.Windows.Application.Current.MainWindow
    ''' <summary>
    ''' A single voice window lives for the whole module lifetime; every handler and ToWinVoice act
    ''' on this same instance.
    ''' </summary>
    Private VoiceWindow As New MainWindow2
    Public Silent As Boolean
    Private MsgTxt As String
    ''' <summary>
    ''' Set by InitVoice: 2 when the recognizer culture name starts or ends with "de" (case
    ''' ignored), otherwise 0.
    ''' </summary>
    Public VcLanguage As Integer


    Public EditMode As Boolean = False  'Preset if Voi. Win. is in Edit-Mode
    Public ModEdit As Integer = 0       'Preset if Window is open
    Public VoiceCmd As String           'Preset Command if Editor is opening

    ''' <summary>
    ''' Indexed by command ID, which covers IDs 0 to 1700 (modules reach 1700).
    ''' </summary>
    Public CmdNames(1700) As String

    ''' <summary>
    ''' Runs one voice window action chosen by txt and returns 0, except "getleft" and "gettop",
    ''' which return the window's centre converted from Double to Integer; with Left 100 and Width
    ''' 301, "getleft" computes 250.5, which rounds to even and gives 250. An unknown txt does
    ''' nothing. "end" and "start" also switch VoiceLoaded, which all three recognizer handlers
    ''' check first.
    ''' </summary>
    Public Function ToWinVoice(ByVal txt As String) As Integer

        On Error GoTo err_ToWinVoice
        Select Case txt
            Case ("editor")
                VoiceWindow.ShowWinVoice(True)
                VoiceWindow.Visibility = Windows.Visibility.Visible
                VoiceWindow.OpenEditor(True)
            Case ("calls")
                VoiceWindow.CallsChanged()
            Case ("close")
                VoiceWindow.Close()
            Case ("end")
                VoiceWindow.Visibility = Windows.Visibility.Hidden
                VoiceWindow.SetPause(True)
                VoiceLoaded = False
            Case ("start")
                VoiceWindow.ShowWinVoice(False)    'MainForm call
                VoiceWindow.SetPause(False)      'Pause Off 
                VoiceLoaded = True
            Case ("pausetrue")
                VoiceWindow.SetPause(True)
            Case ("pausefalse")
                VoiceWindow.SetPause(False)
            Case ("color")
                Main.GrdVoiceInput.Background = VoiceWindow.GrdWinVoice.Background
            Case ("getleft")
                Return (VoiceWindow.Left + VoiceWindow.Width / 2)
            Case ("gettop")
                Return (VoiceWindow.Top + VoiceWindow.Height / 2)
            Case ("update")
                VoiceWindow.UpdateVoice(False)
        End Select
        Exit Function
' A failing action is logged with its txt and execution resumes after the failing statement, so
' the caller gets 0 instead of an exception.
err_ToWinVoice:
    TestItem("Error ToWinVoice: " & txt)
    Resume Next
    End Function

    ''' <summary>
    ''' Connects the recognizer to the default audio input, sets VcLanguage from the recognizer
    ''' culture and attaches the three recognition handlers; LoadCommands loads the grammars
    ''' separately. An error does not stop the routine: the handler records which step failed and
    ''' resumes, and at the end either a start-up phrase is spoken or an error message is raised.
    ''' </summary>
    Public Sub InitVoice()

        Dim Init As Boolean
        Dim ID As Integer = 0
        Dim ErrorText As String = ""
        Dim Region As String = ""

        ' ID marks the current step so the handler can tell which part failed; Init becomes True
        ' on any error and selects the error branch at the end.
        On Error GoTo err_InitVoice

        Main.LbVoiceInput.Content = "STARTING DORBEVIO VOICE 2.0 ..."
        ID = 1
        Region = recognizer.RecognizerInfo.Culture.Name.ToString
        TestItem("Region: " & Region)
        VoiceWindow.LbLanguage.Content = Region

        ' Case is folded with LCase, so "de-AT" matches by its first two letters and "fr-DE" by
        ' its last two, both giving 2, while "en-US" gives 0.
        If LCase(Region) = "de-de" _
        Or LCase(Region) = "de" _
        Or Mid(LCase(Region), 1, 2) = "de" _
        Or Right(LCase(Region), 2) = "de" Then
            VcLanguage = 2
        Else
            VcLanguage = 0
        End If
        TestItem("Language " & VcLanguage)

        ID = 2
        ' From here on, any failure, including one while attaching the handlers, is reported as
        ' the audio input step (2).
        recognizer.SetInputToDefaultAudioDevice()
        TestItem("Recognizer: " & recognizer.RecognizerInfo.Name)

        ' A restart after "end" comes here again: the handlers are taken off first, so that each
        ' is attached once.
        RemoveHandler recognizer.SpeechDetected, AddressOf recognizer_SpeechDetected
        RemoveHandler recognizer.SpeechRecognitionRejected, AddressOf recognizer_SpeechRecognitionRejected
        RemoveHandler recognizer.SpeechRecognized, AddressOf recognizer_SpeechRecognized

        AddHandler recognizer.SpeechDetected, _
        AddressOf recognizer_SpeechDetected

        AddHandler recognizer.SpeechRecognitionRejected, _
        AddressOf recognizer_SpeechRecognitionRejected

        AddHandler recognizer.SpeechRecognized, _
        AddressOf recognizer_SpeechRecognized

        Main.LbVoiceInput.Content = ""

        ' Init is still False only if no statement raised an error on the way here.
        If Init = False Then
            Synthesizer.SpeakAsync("Dorbevio Voice has been started.")
        Else
            Msg = "Error initializing Voice:" & vbCrLf & ErrorText
            TestItem(Msg)
            Main.CallMessage(3, 2, 2, "Init Voice", "")
        End If
        Exit Sub

err_InitVoice:
        ' Both step texts can build up: when step 1 has already failed, a line break goes before
        ' the step 2 text, giving a two-line report; an error raised before ID is set to 1 sets
        ' Init but adds no text.
        Init = True

        Select Case ID
            Case 1
                ErrorText = "  (1) Could not connect to Voice Recognition Engine"
            Case 2
                If ErrorText <> "" Then ErrorText &= vbCrLf
                ErrorText &= "  (2) Audio Input not found"
        End Select
        ' Resume Next continues after the failing statement, so an error never ends the routine
        ' early.
        Resume Next

    End Sub

    ''' <summary>
    ''' Rebuilds the whole vocabulary from the voice window lists. It stops recognition, unloads all
    ''' grammars and sorts each spoken command into the actives group (IDs 1100 to 1299) or the
    ''' calls group. It then adds modules and patter phrases, builds three grammars for utterances
    ''' of one, two or three action and call pairs, loads them and restarts continuous recognition.
    ''' Errors are collected as step digits in ErrAtID instead of stopping the routine.
    ''' </summary>
    Public Sub LoadCommands()

        ' ID is the current step (1 to 9) and ErrAtID starts as "0"; the handler appends the digit
        ' of each failing step, so a clean run leaves "0" and raises no message.
        On Error GoTo Err_LoadCommands
        Dim ActName As String = ""
        Dim ActID As Integer = 0
        Dim ID As Integer = 1
        Dim ErrAtID As String = "0"
        Dim PrevCmdID As Integer
        Dim Mode As String = ""
        ' The thread culture is saved here and put back after recognition restarts; because every
        ' error resumes at the next statement, the restore is still reached when a step fails.
        Dim Cult As CultureInfo = Thread.CurrentThread.CurrentCulture

        System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-IN")

        ' Recognition is stopped before UnloadAllGrammars and restarted at step 9, after the new
        ' grammars are loaded.
        recognizer.RecognizeAsyncStop()
        ID = 2
        recognizer.UnloadAllGrammars()

        ' --- CREATE ACTIVE AND GROUP-CALL 
        ' --- IT IS IMPORTANT: SAME ORDER
        Dim rulefullcallrule As New SrgsGrammar.SrgsRule("callfullrule")
        Dim callfull As New SrgsGrammar.SrgsOneOf()

        Dim rulefullactivesrule As New SrgsGrammar.SrgsRule("activesfullrule")
        Dim actfulldoc As New SrgsGrammar.SrgsDocument(rulefullactivesrule)
        Dim actfull As New SrgsGrammar.SrgsOneOf()

        ' --- CREATE WCB AVOID AVOID RULE
        Dim rulewcbfullcallrule As New SrgsGrammar.SrgsRule("wcbfullrule")
        Dim callavfulldoc As New SrgsGrammar.SrgsDocument(rulewcbfullcallrule)
        Dim callavfull As New SrgsGrammar.SrgsOneOf()

        ' --- CREATE AFTER RULE (PATTER AND WC)
        Dim rulefullafterrule_wc As New SrgsGrammar.SrgsRule("wcfullrule")
        Dim after_wc_ruleref As New SrgsGrammar.SrgsDocument(rulefullafterrule_wc)
        Dim after As New SrgsGrammar.SrgsOneOf()

        Dim rulefullcallrule1 As New SrgsGrammar.SrgsRule("fullcallrule")
        Dim rulefullcallrule2 As New SrgsGrammar.SrgsRule("fullcallrule1")
        Dim rulefullcallrule3 As New SrgsGrammar.SrgsRule("fullcallrule2")

        Dim fullcalldoc As New SrgsGrammar.SrgsDocument(rulefullcallrule1)
        Dim fullcalldoc2 As New SrgsGrammar.SrgsDocument(rulefullcallrule2)
        Dim fullcalldoc3 As New SrgsGrammar.SrgsDocument(rulefullcallrule3)

        ID = 3
        ' Each list item gives an ID, a name and a tag; only tags "1" and "2" become phrases, and
        ' each phrase carries a tag that sets its result to the ID, which the recognized handler
        ' reads back.
        For i As Integer = 0 To VoiceWindow.LstCommands.Items.Count - 1
            ActID = CType(VoiceWindow.LstCommands.Items(i), ListItem).ListItemID
            ActName = CType(VoiceWindow.LstCommands.Items(i), ListItem).ListItemNme
            Mode = CType(VoiceWindow.LstCommands.Items(i), ListItem).ListItemTag

            ' --- NEED TO CHECK ALIAS & NORMAL -- TO AVOID SAME NO CREATED ID
            If ActID <> PrevCmdID Then
                CmdNames(ActID) = ActName
                PrevCmdID = ActID
            End If

            ' --- CHECK FOR COMMAND !!!
            Select Case ActID
                ' IDs 1100 to 1299 form the actives group, read back under the act keys; every
                ' other ID joins the calls group, read back under the ca keys.
                Case 1100 To 1299
                    If Mode = "1" Or Mode = "2" Then
                        Dim opt As New SrgsGrammar.SrgsItem(0, 1, Trim(ActName))
                        opt.Add(New SrgsGrammar.SrgsSemanticInterpretationTag("out = " & ActID))
                        actfull.Add(opt)
                    End If
                Case Else
                    If Mode = "1" Or Mode = "2" Then
                        Dim opt As New SrgsGrammar.SrgsItem(0, 1, Trim(ActName))
                        opt.Add(New SrgsGrammar.SrgsSemanticInterpretationTag("out = " & ActID))
                        callfull.Add(opt)
                    End If

            End Select
        Next i


        ' --- FULL CALL SWING RULE
        If Not EditMode And Mid(CallGroups, 4, 1) = "0" Then  'No Swing in Swing Editor or no Swing callgroup selected
            ActID = 171
            Dim opt As New SrgsGrammar.SrgsItem(0, 1, "Swing")
            opt.Add(New SrgsGrammar.SrgsSemanticInterpretationTag("out = " & ActID))
            callfull.Add(opt)
        End If

        ' --- CREATE FULL CALL MODULE RULE  ---
        ID = 4
        ' Module names always overwrite CmdNames for their ID, even if a command item set it
        ' first, and every module joins the calls group whatever its tag.
        For i As Integer = 0 To VoiceWindow.LstModules.Items.Count - 1
            ActID = CType(VoiceWindow.LstModules.Items(i), ListItem).ListItemID 'No SubCommands
            ActName = CType(VoiceWindow.LstModules.Items(i), ListItem).ListItemNme
            CmdNames(ActID) = ActName
            Dim ModuleCall As New SrgsGrammar.SrgsItem(0, 1, ActName)
            ModuleCall.Add(New SrgsGrammar.SrgsSemanticInterpretationTag("out = " & ActID))
            callfull.Add(ModuleCall)
        Next i

        ' --- CREATE AFTER RULES --
        ID = 5
        For i As Integer = 0 To VoiceWindow.LstPatter.Items.Count - 1
            ActName = CType(VoiceWindow.LstPatter.Items(i), ListItem).ListItemNme
            Dim aftercall As New SrgsGrammar.SrgsItem(0, 1, ActName)
            ' Patter phrases all return 0, so a patter phrase only fills the utterance and sends no
            ' command; in the editor's patter list GetSemanticValue selects it.
            aftercall.Add(New SrgsGrammar.SrgsSemanticInterpretationTag("out = 0"))
            after.Add(aftercall)
        Next i

        ' --- CREATE RULES ---
        ID = 6
        ' Each one-of list gets its own rule so the top-level rules can reference it and copy its
        ' result through rules.groupcalls, rules.groupactives or rules.groupafter.
        Dim groupCallsRule As New SrgsGrammar.SrgsRule("groupcalls")
        groupCallsRule.Add(callfull)
        Dim groupCallsRef = New SrgsGrammar.SrgsRuleRef(groupCallsRule)

        Dim groupActivesRule As New SrgsGrammar.SrgsRule("groupactives")
        groupActivesRule.Add(actfull)
        Dim groupActivesRef = New SrgsGrammar.SrgsRuleRef(groupActivesRule)

        Dim groupAfterRule As New SrgsGrammar.SrgsRule("groupafter")
        groupAfterRule.Add(after)
        Dim groupAfterRef = New SrgsGrammar.SrgsRuleRef(groupAfterRule)

        ' ---- CREATE FULL CALL RULES---
        If actfull.Items.Count > 0 Then
            rulefullcallrule1.Add(groupActivesRef)
            rulefullcallrule1.Add(New SrgsGrammar.SrgsSemanticInterpretationTag("out.act1=rules.groupactives"))
        End If

        If callfull.Items.Count > 0 Then
            rulefullcallrule1.Add(groupCallsRef)
            rulefullcallrule1.Add(New SrgsGrammar.SrgsSemanticInterpretationTag("out.ca1=rules.groupcalls"))
        End If

        If after.Items.Count > 0 Then
            rulefullcallrule1.Add(groupAfterRef)
            rulefullcallrule1.Add(New SrgsGrammar.SrgsSemanticInterpretationTag("out.af1=rules.groupafter"))
        End If

        ' The second rule repeats the actives and calls pair twice, storing act1, ca1, act2 and
        ' ca2, then the patter group as af1, so "action, call, action, call" yields two pairs.
        If actfull.Items.Count > 0 Then
            rulefullcallrule2.Add(groupActivesRef)
            rulefullcallrule2.Add(New SrgsGrammar.SrgsSemanticInterpretationTag("out.act1=rules.groupactives"))
        End If

        If callfull.Items.Count > 0 Then
            rulefullcallrule2.Add(groupCallsRef)
            rulefullcallrule2.Add(New SrgsGrammar.SrgsSemanticInterpretationTag("out.ca1=rules.groupcalls"))
        End If

        If actfull.Items.Count > 0 Then
            rulefullcallrule2.Add(groupActivesRef)
            rulefullcallrule2.Add(New SrgsGrammar.SrgsSemanticInterpretationTag("out.act2=rules.groupactives"))
        End If

        If callfull.Items.Count > 0 Then
            rulefullcallrule2.Add(groupCallsRef)
            rulefullcallrule2.Add(New SrgsGrammar.SrgsSemanticInterpretationTag("out.ca2=rules.groupcalls"))
        End If

        If after.Items.Count > 0 Then
            rulefullcallrule2.Add(groupAfterRef)
            rulefullcallrule2.Add(New SrgsGrammar.SrgsSemanticInterpretationTag("out.af1=rules.groupafter"))
        End If

        ' The third rule has three pairs (act1/ca1 to act3/ca3) and then af1; the recognized
        ' handler reads these keys in the same order, so commands run in the order spoken.
        If actfull.Items.Count > 0 Then
            rulefullcallrule3.Add(groupActivesRef)
            rulefullcallrule3.Add(New SrgsGrammar.SrgsSemanticInterpretationTag("out.act1=rules.groupactives"))
        End If

        If callfull.Items.Count > 0 Then
            rulefullcallrule3.Add(groupCallsRef)
            rulefullcallrule3.Add(New SrgsGrammar.SrgsSemanticInterpretationTag("out.ca1=rules.groupcalls"))
        End If

        If actfull.Items.Count > 0 Then
            rulefullcallrule3.Add(groupActivesRef)
            rulefullcallrule3.Add(New SrgsGrammar.SrgsSemanticInterpretationTag("out.act2=rules.groupactives"))
        End If

        If callfull.Items.Count > 0 Then
            rulefullcallrule3.Add(groupCallsRef)
            rulefullcallrule3.Add(New SrgsGrammar.SrgsSemanticInterpretationTag("out.ca2=rules.groupcalls"))
        End If

        If actfull.Items.Count > 0 Then
            rulefullcallrule3.Add(groupActivesRef)
            rulefullcallrule3.Add(New SrgsGrammar.SrgsSemanticInterpretationTag("out.act3=rules.groupactives"))
        End If

        If callfull.Items.Count > 0 Then
            rulefullcallrule3.Add(groupCallsRef)
            rulefullcallrule3.Add(New SrgsGrammar.SrgsSemanticInterpretationTag("out.ca3=rules.groupcalls"))
        End If

        If after.Items.Count > 0 Then
            rulefullcallrule3.Add(groupAfterRef)
            rulefullcallrule3.Add(New SrgsGrammar.SrgsSemanticInterpretationTag("out.af1=rules.groupafter"))
        End If


        ' With all three lists empty no grammar is loaded and "X" is added to ErrAtID, which makes
        ' the error message below appear.
        If actfull.Items.Count > 0 Or callfull.Items.Count > 0 Or after.Items.Count > 0 Then
            ID = 7

            ' --- DEFINE FULL CALL RULE
            If actfull.Items.Count > 0 Then fullcalldoc.Rules.Add(groupActivesRule)
            If callfull.Items.Count > 0 Then fullcalldoc.Rules.Add(groupCallsRule)
            If after.Items.Count > 0 Then fullcalldoc.Rules.Add(groupAfterRule)
            Dim fullcallgrammar As New Grammar(fullcalldoc)

            If actfull.Items.Count > 0 Then fullcalldoc2.Rules.Add(groupActivesRule)
            If callfull.Items.Count > 0 Then fullcalldoc2.Rules.Add(groupCallsRule)
            If after.Items.Count > 0 Then fullcalldoc2.Rules.Add(groupAfterRule)
            Dim fullcallgrammar2 As New Grammar(fullcalldoc2)

            If actfull.Items.Count > 0 Then fullcalldoc3.Rules.Add(groupActivesRule)
            If callfull.Items.Count > 0 Then fullcalldoc3.Rules.Add(groupCallsRule)
            If after.Items.Count > 0 Then fullcalldoc3.Rules.Add(groupAfterRule)
            Dim fullcallgrammar3 As New Grammar(fullcalldoc3)

            ' All three grammars stay loaded together, so utterances of one, two or three pairs
            ' can each find a matching grammar.
            recognizer.LoadGrammar(fullcallgrammar3)
            recognizer.LoadGrammar(fullcallgrammar2)
            recognizer.LoadGrammar(fullcallgrammar)
            ID = 8
            ' Silent suppresses this spoken confirmation only.
            If Not Silent Then Synthesizer.SpeakAsync("Vocabulary updated.")

        Else
            ErrAtID &= "X"
        End If

        ID = 9
        ' Multiple mode keeps recognizing utterances until the next RecognizeAsyncStop, so the
        ' handlers below fire for each phrase.
        recognizer.RecognizeAsync(RecognizeMode.Multiple)
        ' The grammars are loaded: the thread gets its culture back, so that dates in MM/dd/yyyy
        ' (VerDate, the licence and update dates) are still read month first.
        Thread.CurrentThread.CurrentCulture = Cult
        TestItem("Errors in Load Commands: " & ErrAtID)

        If Not ErrAtID = "0" Then
            Msg = "Error " & ErrAtID & " loading Voice Commands"
            Main.CallMessage(3, 2, 2, "Load Commands", "")
        End If

        Exit Sub
Err_LoadCommands:
        ' Steps are single digits, so comparing the last character of ErrAtID skips repeats:
        ' failures at steps 3, 3 and 5 give "035".
        If CType(Right(ErrAtID, 1), Integer) <> ID Then ErrAtID &= CStr(ID)
        Resume Next
    End Sub


    ''' <summary>
    ''' Only updates the voice window status label while voice is loaded, showing whether Pause is
    ''' on; it sends no command.
    ''' </summary>
    Private Sub recognizer_SpeechDetected(ByVal sender As System.Object, _
    ByVal e3 As SpeechDetectedEventArgs)

        If VoiceLoaded = False Then 'Voice Command is Disabled
            Exit Sub
        End If

        If Pause = True Then
            VoiceWindow.LbCommand.Content = "Not Listening"
        Else
            VoiceWindow.LbCommand.Content = "Speech Detected"
        End If

    End Sub

    ''' <summary>
    ''' Shows a status text for a rejected utterance only when voice is loaded and not paused;
    ''' errors are ignored.
    ''' </summary>
    Private Sub recognizer_SpeechRecognitionRejected(ByVal sender As System.Object, _
        ByVal e4 As System.Speech.Recognition.SpeechRecognitionRejectedEventArgs)

        On Error Resume Next
        If VoiceLoaded = False Then Exit Sub

        If Pause = False Then
            VoiceWindow.LbCommand.Content = "Could not understand Command"
        End If

    End Sub


    ''' <summary>
    ''' Builds a sound buffer in memory and plays it, blocking until it ends, unless audio is
    ''' unchecked in the voice window. Bytes 0 to 43 are fixed, except 40 to 43, which depend on
    ''' dur; the samples from index 44 follow a rising and falling ramp whose peak is set by pitch.
    ''' </summary>
    Public Sub Play(ByVal dur As Integer, ByVal pitch As Byte)

        If VoiceWindow.ChkAudio.IsChecked = False Then Exit Sub
        Dim i As Integer
        Dim WaveBuf(10050) As Byte
        Dim fl As Boolean
        Dim setpitch As Byte = 0
        WaveBuf(0) = 82
        WaveBuf(1) = 73
        WaveBuf(2) = 70
        WaveBuf(3) = 70
        WaveBuf(4) = 36
        WaveBuf(5) = 8
        WaveBuf(6) = 0
        WaveBuf(7) = 0
        WaveBuf(8) = 87
        WaveBuf(9) = 65
        WaveBuf(10) = 86
        WaveBuf(11) = 69
        WaveBuf(12) = 102
        WaveBuf(13) = 109
        WaveBuf(14) = 116
        WaveBuf(15) = 32
        WaveBuf(16) = 16
        WaveBuf(17) = 0
        WaveBuf(18) = 0
        WaveBuf(19) = 0
        WaveBuf(20) = 1
        WaveBuf(21) = 0
        WaveBuf(22) = 2
        WaveBuf(23) = 0
        WaveBuf(24) = 34
        WaveBuf(25) = 86
        WaveBuf(26) = 0
        WaveBuf(27) = 0
        WaveBuf(28) = 136
        WaveBuf(29) = 88
        WaveBuf(30) = 1
        WaveBuf(31) = 0
        WaveBuf(32) = 4
        WaveBuf(33) = 0
        WaveBuf(34) = 16
        WaveBuf(35) = 0
        WaveBuf(36) = 100
        WaveBuf(37) = 97
        WaveBuf(38) = 116
        WaveBuf(39) = 97
        ' Only 10000 and 5000 are kept; any other dur becomes 2500, so the sample loop ends at
        ' index 10044 at most, inside the 10051-byte buffer.
        If dur = 10000 Then
            WaveBuf(40) = 16
            WaveBuf(41) = 39
            WaveBuf(42) = 0
            WaveBuf(43) = 0
        ElseIf dur = 5000 Then
            WaveBuf(40) = 136
            WaveBuf(41) = 19
            WaveBuf(42) = 0
            WaveBuf(43) = 0
        Else
            WaveBuf(40) = 196
            WaveBuf(41) = 9
            WaveBuf(42) = 0
            WaveBuf(43) = 0
            dur = 2500
        End If
        ' Capping pitch at 254 keeps the ramp within a Byte: setpitch stays even and stops rising
        ' once it reaches pitch or pitch + 1, so it is never above 254.
        If pitch > 254 Then pitch = 254
        setpitch = 0
        fl = True
        ' setpitch changes by 2 only on odd indices, so each level is held for two samples; with
        ' pitch 10 it climbs 0, 2 ... 10 over indices 44 to 53, falls back to 0 at index 63 and
        ' repeats every 20 samples.
        For i = 44 To 44 + dur
            If fl = True Then
                If i Mod 2 = 1 Then setpitch += 2
            Else
                If i Mod 2 = 1 Then setpitch -= 2
            End If
            If setpitch >= pitch Then fl = False
            If setpitch < 1 Then fl = True
            WaveBuf(i) = setpitch
        Next i
        My.Computer.Audio.Play(WaveBuf, AudioPlayMode.WaitToComplete)

    End Sub

    ''' <summary>
    ''' Ignored while voice is unloaded and does nothing while paused. Otherwise it sets the label,
    ''' then reads every semantic key the grammars produce, pairs first and patter last, and each
    ''' read dispatches its own ID.
    ''' </summary>
    Private Sub recognizer_SpeechRecognized(ByVal sender As System.Object, _
        ByVal e5 As System.Speech.Recognition.SpeechRecognizedEventArgs)

        Dim flagThread As Boolean = True
        ' Display the best guess at the spoken words.
        On Error Resume Next
        If VoiceLoaded = False Then Exit Sub

        Select Case Pause

            Case False

                If EditMode = True Then
                    ' In edit mode the label shows the whole utterance; outside it the label is
                    ' emptied so GetSemanticValue can append one command name per key.
                    VoiceWindow.LbCommand.Content = e5.Result.Text.ToUpper
                Else
                    VoiceWindow.LbCommand.Content = ""
                End If

                ' --- DEFINE TAGS
                GetSemanticValue("act1", e5)
                GetSemanticValue("ca1", e5)
                GetSemanticValue("act2", e5)
                GetSemanticValue("ca2", e5)
                GetSemanticValue("act3", e5)
                GetSemanticValue("ca3", e5)
                GetSemanticValue("co", e5)
                GetSemanticValue("af1", e5)

            Case True

        End Select

        Exit Sub

    End Sub

    ''' <summary>
    ''' Reads the value stored under semtag and converts it with Val; a missing key or any failure
    ''' gives 0, which callers treat as no command. A stored value of 1005 gives 1005.
    ''' </summary>
    Private Function GetSemanticID(ByVal semtag As String, _
    ByVal e5 As System.Speech.Recognition.SpeechRecognizedEventArgs) _
    As Integer
        Dim CommandID As Integer
        Try
            CommandID = Val(e5.Result.Semantics(semtag).Value.ToString)
        Catch ex As Exception
            CommandID = 0
        End Try
        Return CommandID

    End Function

    ''' <summary>
    ''' Dispatches the command stored under one semantic key: looks up its name in CmdNames, handles
    ''' IDs 1320 to 1323, then routes by EditMode to the main window, the voice window or the
    ''' editor's list selection. A key absent from the result does nothing, so the caller can ask
    ''' for every key.
    ''' </summary>
    Private Sub GetSemanticValue(ByVal semtag As String, _
    ByVal e5 As System.Speech.Recognition.SpeechRecognizedEventArgs)

        Dim flagThread As Boolean = True
        On Error Resume Next
        If e5.Result.Semantics.ContainsKey(semtag) = False Then Exit Sub

        Dim Semantic As String
        Dim nme As String
        Dim I As Integer
        Dim ID As Integer = GetSemanticID(semtag, e5)

        ' ID 0 goes on only for a patter phrase (af1), which the editor selects below.
        If ID = 0 And semtag <> "af1" Then Exit Sub

        ' nme is the whole utterance in upper case, not just the part for this key, so with
        ' several pairs each key sees the same text.
        nme = e5.Result.Text.ToUpper
        Dim cmd As String = CmdNames(ID).ToUpper

        ' With the alias box checked in edit mode, the label shows the spoken words instead of the
        ' stored command name.
        If EditMode And VoiceWindow.ChkShowAlias.IsChecked Then
            Semantic = nme
        Else
            Semantic = cmd
        End If

        ' ----------
        '   ACTIONS
        If ID > 0 Then
            Select Case ID
                ' IDs 1320 to 1323 set MsgClick only while MsgOn is True, mapping 1320 to 2, 1321
                ' to 1, 1322 to 4 and 1323 to 3; they are still routed below like any other ID.
                Case 1320 To 1323
                    Select Case MsgOn
                        Case True
                            Select Case ID
                                Case 1320
                                    MsgClick = 2
                                Case 1321
                                    MsgClick = 1
                                Case 1322
                                    MsgClick = 4
                                Case 1323
                                    MsgClick = 3
                            End Select
                        Case False
                    End Select
            End Select

            Select Case EditMode
                Case False
                    ' Names build up with a trailing space, so a two-pair utterance shows both
                    ' names in the order spoken.
                    VoiceWindow.LbCommand.Content = VoiceWindow.LbCommand.Content.ToString & Semantic & " "
                    ' For example 1452 goes to the voice window, 1420 and 1500 go nowhere, and
                    ' 1501 goes to the main window.
                    Select Case ID
                        ' Outside edit mode, IDs from 1400 to 1500 are not forwarded to the main
                        ' window; those that the voice window takes outside edit mode go there.
                        Case Is < 1400, Is > 1500
                            Main.VoiceCmdReceived(ID, cmd)
                        Case 1401 To 1406, 1452 To 1453
                            VoiceWindow.WindowCommand(ID, cmd)
                    End Select
                Case True
                    Select Case ID
                        Case 1400 To 1499 ' AREA COMMANDS
                            ' Area commands 1400 to 1499 go to the voice window. Everything else
                            ' goes to the main window unless "to editor" is checked.
                            VoiceWindow.WindowCommand(ID, cmd)
                        Case Else
                            ' ROUTE COMMANDS
                            If VoiceWindow.ChkToEditor.IsChecked = False Then
                                Main.VoiceCmdReceived(ID, cmd)
                                Exit Sub
                            End If
                            ' Only IDs below 1400, and only while ModEdit is below 1, move the
                            ' editor selection: the first row whose trimmed, upper-case name
                            ' equals the whole utterance is selected, so "lights on" selects a row
                            ' named "Lights on ". IDs from 1500 up do nothing here.
                            If ID < 1400 And ModEdit < 1 Then
                                'Editor is open ! GO TO !
                                For I = 0 To VoiceWindow.LstCommands.Items.Count - 1
                                    If Trim(CType(VoiceWindow.LstCommands.Items(I), ListItem).ListItemNme).ToUpper = nme Then
                                        VoiceWindow.LstCommands.SelectedIndex = I
                                        Exit For
                                    End If
                                Next I
                            End If
                    End Select
            End Select

        ElseIf ID = 0 And semtag = "af1" And EditMode Then
            ' The patter branch uses the utterance in its original case and passes it to the voice
            ' window as command 0 only when ModEdit is 2.
            nme = e5.Result.Text

            If nme <> "" And ModEdit = 2 Then
                VoiceWindow.WindowCommand(0, nme)
            End If

        End If

    End Sub


End Module
