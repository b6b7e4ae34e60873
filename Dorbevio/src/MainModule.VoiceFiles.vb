' Moves a user's voice settings between the Calls and Patter tables and a single-string .cvf text
' file. VoiceExport writes a header, then a # entry per call holding its alias phrases, a %
' section of patter phrases and a $ section of module entries; VoiceImport parses the same markers
' back into rows. Patter rows with IDs under 1500 are plain phrases, while higher IDs hold module
' entries whose first 20 characters act as a name and whose text from the 22nd character is the
' phrase. Both routines prompt through Main.CallMessage and read the reply from the shared Msg and
' MsgCode. Import changes the database only at the two Update calls at its end, after all parsing
' is done.
Option Explicit On
Imports System.Data.OleDb
Imports System.IO.File
Imports System.Net.Mail
Imports System.IO
Imports System.IO.Compression
Imports System.Data
Imports System.Xml.Serialization
Imports System.Windows.Forms
Partial Module MainModule

    ''' <summary>
    ''' Asks what to import, reads the chosen .cvf file, and adds or replaces alias, patter and
    ''' module rows. Incoming phrases that match existing text in another category are dropped.
    ''' </summary>
    Public Sub VoiceImport()
        ' Imports Voice Commands from a .cvf file.
        Dim Sx As String = ""
        Dim CX As Integer
        ' Starting at 1500 makes the first module added get ID 1501 when no module row exists.
        Dim TT As Integer = 1500
        Dim AC As Integer
        Dim OB As Integer
        Dim VX As Integer
        ' KL later holds every alias phrase in Calls, CC existing patter phrases, BB existing
        ' module phrases and AA existing module names.
        Dim KL As New List(Of String)
        Dim BB As New List(Of String)
        Dim CC As New List(Of String)
        Dim AA As New List(Of String)
        Dim AB As String = ""
        Dim EE As String
        Dim CA As OleDbDataAdapter
        Dim CB As OleDbCommandBuilder
        Dim A As Integer
        Dim OX As Integer
        Dim VV As Integer
        Dim VL As Integer
        Dim M As Integer
        Dim CR() As DataRow
        Dim DR As DataRow
        Dim PP As OleDbDataAdapter
        Dim PB As OleDbCommandBuilder
        ' DP and PT hold the last column filled in each alias group of the current call.
        Dim DP As Integer
        Dim PT As Integer
        Dim DS As String
        Dim DZ As String
        Dim PX As DataSet = New DataSet()
        Dim CP As DataSet = New DataSet()
        ' Any failing statement during parsing is skipped without a message; only the final
        ' Updates get a handler.
        On Error Resume Next
SS:
        Main.CallMessage(1, 3, 10, "Import Voice Commands", "")
        If MsgCode = 1 Then Exit Sub
        ' The reply in Msg is a four-digit choice; "000" in digits two to four means no category
        ' was ticked.
        If Mid(Msg, 2, 3) = "000" Then
            Msg = "Nothing selected -Retry?"
            Main.CallMessage(2, 12, 4, "Import Voice Commands", "")
            If MsgCode = 3 Then Exit Sub
            GoTo SS
        End If
        Dim CG As Boolean = False
        Dim TX As Boolean = False
        Dim PA As Boolean = False
        Dim EX As Boolean = False
        Dim DW As Integer
        Dim RV As Boolean
        Dim OC As Integer
        ' The first digit 1 means replace, anything else means add. The next three digits flag
        ' alias, patter and modules, so "1101" replaces alias and modules and leaves patter alone.
        If Mid(Msg, 1, 1) = "1" Then
            Sx = "Going to replace all "
        Else
            PA = True
            Sx = "Going to add "
        End If
        Select Case Mid(Msg, 2, 3)
            Case "111"
                CG = True
                TX = True
                EX = True
                Sx += "Alias, Patter and Voice Modules."
            Case "110"
                CG = True : TX = True
                Sx += "Alias and Patter."
            Case "101"
                CG = True : EX = True
                Sx += "Alias and Voice Modules."
            Case "100"
                CG = True
                Sx += "Alias."
            Case "011"
                TX = True : EX = True
                Sx += "Patter and Voice Modules."
            Case "010"
                TX = True
                Sx += "Patter."
            Case "001"
                EX = True
                Sx += "Voice Modules."
        End Select
        Msg = Sx & vbCrLf & vbCrLf & "Please select a Dorbevio voice file (.cvf) in the next window."
        Main.CallMessage(1, 3, 2, "Import Voice Commands", "")
        ' MsgCode 1 here returns to the first prompt rather than ending the import.
        If MsgCode = 1 Then GoTo SS
        ' The returned text is the whole file, checked by its first 19 characters; an empty result
        ' ends the import.
        Sx = OpenFile("cvf", "Voice")
        If Sx = "" Then Exit Sub
        If Mid(Sx, 1, 19) <> "DORBEVIO VOICE FILE" Then
            Msg = "This is not a Dorbevio Voice File."
            Main.CallMessage(1, 2, 2, "Import Voice Commands", "")
            Exit Sub
        End If
        ' All * to , - * character causes string export to fail because of an * is used for a Regex character
        For A = 52 To Len(Sx)
            If Mid(Sx, A, 1) = "*" Then
                Mid(Sx, A, 1) = ","
            End If
        Next
        ' Uses the same filter as VoiceExport, so call IDs in the file resolve against the same
        ' set of rows.
        EE = "SELECT * FROM Calls WHERE CGroup <> 9 AND Gen < 2 AND Var > -1 ORDER BY CallID;"
        CA = New OleDbDataAdapter(EE, Connection)
        CA.Fill(PX, "Calls")
        ' The builder supplies the commands CA.Update uses to write the edited rows back. Quoting
        ' lets them use column names such as Index and Short.
        CB = New OleDbCommandBuilder(CA)
        CB.QuotePrefix = "["
        CB.QuoteSuffix = "]"
        EE = "SELECT * FROM Patter WHERE ID > 0 ORDER BY ID;"
        PP = New OleDbDataAdapter(EE, Connection)
        PP.Fill(CP, "Patter")
        PB = New OleDbCommandBuilder(PP)
        ' Existing module text is split at fixed positions: characters 1 to 20 go to AA, character
        ' 21 is skipped, and the rest goes to BB.
        For OC = 0 To CP.Tables("Patter").Rows.Count - 1 'get phrases from existing database
            AC = CP.Tables("Patter").Rows(OC).Item(0)
            If Not IsNothing(CP.Tables("Patter").Rows(OC).Item(1)) Then
                AB = CP.Tables("Patter").Rows(OC).Item(1).ToString
                If AB <> "" Then
                    Select Case AC
                        Case Is < 1500
                            CC.Add(AB)
                        Case Else
                            BB.Add(Mid(AB, 22))
                            AA.Add(Mid(AB, 1, 20))
                    End Select

                End If
            End If
            ' This runs even for empty text, and rows come in ID order, so CX and TT end as the
            ' highest ID seen below 1500 and from 1500 up.
            Select Case AC
                Case Is < 1500
                    CX = AC
                Case Else
                    TT = AC
            End Select
        Next
        ' In add mode new IDs follow the last ID read in each range, or start at 1 and 1501 when
        ' the range holds none, since rows are read in ID order; replace mode restarts at 1 and
        ' 1501.
        If Not PA Then
            CX = 0 : TT = 1500
        End If
        If CG Then
            ' Each # is followed by a four-digit call ID, so "#0007" gives AC = 7. An ID with no
            ' matching Calls row has its phrases ignored.
            For VV = 52 To Len(Sx) 'add/replace voice alias
                If Mid(Sx, VV, 1) = "#" Then
                    AC = CInt(Mid(Sx, VV + 1, 4))
                    CR = PX.Tables("Calls").Select("CallID = " & AC)
                    If CR.Count > 0 Then
                        ' Flags 16 and 23 reset to True and columns 17 to 22 and 24 to 29 are
                        ' emptied, so the file's phrases replace the call's phrases in add mode
                        ' too.
                        For M = 16 To 29
                            Select Case M
                                Case 16
                                    CR(0).Item(M) = True
                                Case 23
                                    CR(0).Item(M) = True
                                Case Else
                                    CR(0).Item(M) = ""
                            End Select
                        Next M
                        DP = 16 : PT = 23
                        For A = VV + 5 To Len(Sx)
                            Select Case Mid(Sx, A, 1)
                                Case "#", "%", "$"
                                    ' Setting VV to one before the next # makes Next VV land on
                                    ' that #, so the next call entry is parsed from its start.
                                    ' The last call entry ends where the patter (%) or module
                                    ' ($) section begins.
                                    VV = A - 1 : Exit For
                                ' The opener picks the column group and its flag: "<" and "}" set
                                ' column 16 True, "]" sets it False, "{" and "[" set column 23.
                                Case "<", "}", "]", "[", "{"
                                    Select Case Mid(Sx, A, 1)
                                        Case "<", "}"
                                            RV = False
                                            CR(0).Item(16) = True
                                        Case "]"
                                            RV = False
                                            CR(0).Item(16) = False
                                        Case "{"
                                            RV = True
                                            CR(0).Item(23) = True
                                        Case "["
                                            RV = True
                                            CR(0).Item(23) = False
                                    End Select
                                    For VL = A + 1 To Len(Sx)
                                        If Mid(Sx, VL, 1) = ">" Then
                                            DZ = Mid(Sx, A + 1, VL - A - 1)
                                            ' When patter is not imported, an alias phrase that
                                            ' existing patter matches is dropped, and the same
                                            ' holds for modules. DZ is the Like pattern, so its *,
                                            ' ? and # act as wildcards.
                                            If Not TX Then
                                                For M = 0 To CC.Count - 1
                                                    If CC(M) Like DZ Then GoTo SJ
                                                Next
                                            End If
                                            If Not EX Then
                                                For M = 0 To BB.Count - 1
                                                    If BB(M) Like DZ Then GoTo SJ
                                                Next
                                            End If
                                            ' DW counts accepted alias phrases over all calls for
                                            ' the final summary.
                                            DW += 1
                                            Select Case RV
                                                Case False
                                                    DP += 1
                                                    ' DP starts at 16, so the first English-group phrase
                                                    ' lands in column 17, the second in 18, and so on.
                                                    CR(0).Item(DP) = DZ
                                                ' RV = True: phrases introduced by { or [ go to
                                                ' columns 24 to 29.
                                                Case True
                                                    PT += 1
                                                    CR(0).Item(PT) = DZ
                                            End Select
                                            Exit For
                                        End If
                                    Next VL
                            End Select
SJ:
                        Next A
                    End If
                End If
            Next VV
        End If
        ' Built after the alias pass, so patter and modules are checked against the alias set just
        ' imported. Columns 16 and 23 are skipped because they hold flags, not phrases.
        For OX = 0 To PX.Tables("Calls").Rows.Count - 1
            For A = 15 To 29
                If Not A = 16 And Not A = 23 Then
                    If Not IsNothing(PX.Tables("Calls").Rows(OX).Item(A)) Then
                        AB = PX.Tables("Calls").Rows(OX).Item(A).ToString
                        If AB = "" Then
                        Else
                            KL.Add(AB)
                        End If
                    End If
                End If
            Next A
        Next OX
        If TX = True Then
            If Not PA Then
                ' Deletes only patter rows; module rows (1500 and up) stay. CX was reset to 0, so
                ' new patter IDs restart at 1.
                For VV = 0 To CP.Tables("Patter").Rows.Count - 1 'remove all patery outside of mini-modules
                    AC = CP.Tables("Patter").Rows(VV).Item(0)
                    If AC < 1500 Then
                        CP.Tables("Patter").Rows(VV).Delete()
                    End If
                Next
            End If
            For VV = 52 To Len(Sx)
                If Mid(Sx, VV, 1) = "%" Then
                    'Patter not in rule list
                    For A = VV + 1 To Len(Sx)
                        If Mid(Sx, A, 1) = "<" Then
                            For VL = A + 1 To Len(Sx)
                                If Mid(Sx, VL, 1) = ">" Then
                                    DZ = Mid(Sx, A + 1, VL - A - 1)
                                    ' In add mode a phrase that matches existing patter is
                                    ' skipped, and so is one matching an existing module unless
                                    ' modules are being imported. A match with any alias always
                                    ' skips it.
                                    If PA Then
                                        For M = 0 To CC.Count - 1
                                            If CC(M) Like DZ Then GoTo FF
                                        Next
                                    End If
                                    If PA = True And EX = False Then
                                        For M = 0 To BB.Count - 1
                                            If BB(M) Like DZ Then GoTo FF
                                        Next
                                    End If
                                    For M = 0 To KL.Count - 1
                                        If KL(M) Like DZ Then GoTo FF
                                    Next
                                    OB = OB + 1
                                    DR = CP.Tables("Patter").NewRow()
                                    ' New IDs continue from the last patter ID, e.g. after a
                                    ' highest ID of 40 the next phrase gets 41.
                                    CX = CX + 1
                                    DR(0) = CX : DR(1) = DZ
                                    CP.Tables("Patter").Rows.Add(DR)
                                    ' Moving A to the closing ">" makes the scan resume just after
                                    ' this phrase.
                                    A = VL : Exit For
                                End If
                            Next
                        End If
FF:
                    Next A
                End If
            Next VV
        End If

        If EX And Not PA Then
            ' Only replace mode removes the modules. Delete only marks fetched rows, so the row
            ' count and indexes stay valid during the loop; the rows leave the database at
            ' PP.Update.
            For VV = 0 To CP.Tables("Patter").Rows.Count - 1
                AC = CP.Tables("Patter").Rows(VV).Item(0)
                If AC > 1500 Then
                    CP.Tables("Patter").Rows(VV).Delete()
                End If
            Next
        End If
        For VV = 52 To Len(Sx)
            ' The EX test sits inside the loop, so nothing is added unless modules were chosen.
            If Mid(Sx, VV, 1) = "$" And EX Then 'import mimi module
                For A = VV + 1 To Len(Sx)
                    If Mid(Sx, A, 1) = "[" Then
                        For PT = A + 1 To Len(Sx)
                            If Mid(Sx, PT, 1) = "]" Then
                                ' The whole bracketed entry is stored as the row text. Its name
                                ' (first 20 characters) and phrase (from the 22nd) are used only
                                ' for the duplicate checks.
                                DS = Mid(Sx, A + 1, PT - A - 1)
                                DZ = Mid(DS, 22)
                                AB = Mid(DS, 1, 20)
                                ' Add mode skips an entry whose phrase matches an existing module
                                ' phrase or whose name equals an existing name exactly.
                                If PA = True Then
                                    For M = 0 To BB.Count - 1
                                        If BB(M) Like DZ Then GoTo JH
                                    Next
                                    For M = 0 To AA.Count - 1
                                        If AA(M) = AB Then GoTo JH
                                    Next
                                End If

                                ' In both modes an entry is skipped when existing patter (as read
                                ' before this import) or any alias phrase matches it.
                                For M = 0 To CC.Count - 1
                                    If CC(M) Like DZ Then GoTo JH
                                Next
                                For M = 0 To KL.Count - 1
                                    If KL(M) Like DZ Then GoTo JH
                                Next
                                DR = CP.Tables("Patter").NewRow()
                                ' TT continues from the last module ID, so with no modules the
                                ' first entry gets 1501.
                                TT = TT + 1
                                DR(0) = TT : DR(1) = DS
                                CP.Tables("Patter").Rows.Add(DR)
                                VX += 1
                                A = PT
                                Exit For
                            End If
                        Next
                    End If
JH:
                Next A
            End If
        Next VV
        ' AB now names the step being saved, so the handler can report which part failed.
        On Error GoTo SP
        AB = "Voice Alias"
        CA.Update(PX, "Calls")
        AB = "Patter and/or Voice Modules"
        PP.Update(CP, "Patter")
        On Error Resume Next
        If DW > 0 Or OB > 0 Or VX > 0 Then
            Msg = "Items imported:" : Msg += vbCrLf & DW & " Voice Alias"
            Msg += vbCrLf & OB & " Patter Phrases"
            Msg += vbCrLf & VX & " Mini-Modules"
        Else
            Msg = "Nothing imported."
        End If
        Main.CallMessage(1, 2, 2, "Import Voice Commands", "")
        Exit Sub
' The handler zeroes the counts of the failed step and shows the message. Resume Next continues
' after the failing Update, so a failed Calls save still lets the Patter save run, and the summary
' then shows 0 Voice Alias.
SP:
        Msg = "Did not import " & AB

        Select Case AB
            Case "Voice Alias" : DW = 0
            Case "Patter and/or Voice Modules" : OB = 0 : VX = 0
        End Select
        Main.CallMessage(4, 2, 2, "Import Voice Commands", "")
        Resume Next
    End Sub

    ''' <summary>
    ''' Builds the .cvf text from Calls and Patter and saves it. Auto skips every prompt, for
    ''' unattended backups. Returns True only when SaveFile reports success.
    ''' </summary>
    Public Function VoiceExport(Auto As Boolean) As Boolean
        ' Create Dorbevio Voce File
        Dim SX As String
        Dim J As Integer
        Dim CA As OleDbDataAdapter
        Dim DS, DP As DataSet
        Dim K As Integer
        Dim CID As Integer
        Dim VP As String
        Dim E As Integer
        Dim F As Integer
        Dim PC As Integer
        Dim L As Integer
        Dim DZ As String
        Dim A As Integer
        Dim PP, X, BT As String
        Dim AC As String = UserName
        SX = "" : VP = "" : DZ = "" : BT = "" : X = ""
        PP = "" : DS = New DataSet()
        DP = New DataSet()
        On Error Resume Next
        If Auto Then
            AC = "Auto Backup"
        Else
            Msg = "Going to export your voice alias settings, patter and mini-modules to a saved file."
            Msg += vbCrLf & vbCrLf & "Continue?"
            Main.CallMessage(2, 12, 4, "Export Voice", "")
            If MsgCode = 3 Then
                Return False
            End If
        End If
        ' The header is 48 characters plus the digits of Version (51 for Version 200), plus any
        ' UserName length over 15. VoiceImport's scans start at 52, right after it.
        VP = "DORBEVIO VOICE FILE/" & Version & "/" & UserName.PadRight(15) & "/" & Format(Today, "MM/dd/yyyy") & "/"
        PP = "SELECT * FROM Calls WHERE CGroup <> 9 AND Gen < 2 AND Var > -1 ORDER BY CallID;"
        CA = New OleDbDataAdapter(PP, Connection)
        CA.Fill(DS, "Calls")
        For J = 0 To DS.Tables("Calls").Rows.Count - 1
            CID = DS.Tables("Calls").Rows(J).Item(0)
            SX = ""
            ' Columns 16 and 23 come first in their groups, so X is set before the phrase columns
            ' after them. With column 16 True and column 17 "lights on", SX gets "}lights on>".
            For K = 16 To 29
                Select Case K
                    Case 16
                        If DS.Tables("Calls").Rows(J).Item(K) Then
                            X = "}"
                        Else
                            X = "]"
                        End If
                    Case 23
                        If DS.Tables("Calls").Rows(J).Item(K) Then
                            X = "{"
                        Else
                            X = "["
                        End If
                    Case Else
                        If Not IsNothing(DS.Tables("Calls").Rows(J).Item(K)) Then
                            DZ = Trim(DS.Tables("Calls").Rows(J).Item(K).ToString)
                            If DZ <> "" Then
                                SX = SX & X & DZ & ">"
                                Select Case X
                                    Case "}", "]"
                                        E = E + 1
                                    Case "{", "["
                                        F = F + 1
                                End Select
                            End If
                        End If
                End Select
            Next
            ' For each command, create string call id, key words>command>list of commands
            If Len(SX) > 4 Then
                ' Only phrase text longer than four characters is written: "}ab>" (four) is left
                ' out and "}abc>" (five) is kept. The ID is padded to four digits because
                ' VoiceImport reads exactly four after #.
                VP = VP & "#" & Format(CID, "0000") & SX
            End If
        Next J
        ' Create list of patter commands
        PP = "SELECT * FROM Patter WHERE ID > 0  ORDER BY ID;"
        CA = New OleDbDataAdapter(PP, Connection)
        ' Fills a second table into the same DataSet, so one adapter variable serves both queries.
        CA.Fill(DS, "Patter")
        SX = ""
        For J = 0 To DS.Tables("Patter").Rows.Count - 1
            CID = CInt(DS.Tables("Patter").Rows(J).Item(0))
            ' IDs below 1500 go to the % section and IDs above 1500 to the $ section; a row with
            ' ID exactly 1500 goes in neither.
            If CID < 1500 Then
                DZ = Trim(DS.Tables("Patter").Rows(J).Item(1).ToString)
                If DZ <> "" Then
                    SX = SX & "<" & DZ & ">" : PC = PC + 1
                End If
            End If
        Next
        If SX <> "" Then
            VP = VP & "%" & SX
        End If
        SX = ""
        For J = 0 To DS.Tables("Patter").Rows.Count - 1
            CID = CInt(DS.Tables("Patter").Rows(J).Item(0))
            If CID > 1500 Then
                DZ = Trim(DS.Tables("Patter").Rows(J).Item(1).ToString)
                If DZ <> "" Then
                    SX = SX & "[" & DZ & "]" : L = L + 1
                End If
            End If
        Next
        If SX <> "" Then
            VP = VP & "$" & SX
        End If
        ' Commas after the header are written as *; VoiceImport turns every * back into a comma.
        For A = 53 To Len(VP)
            If Mid(VP, A, 1) = "," Then
                Mid(VP, A, 1) = "*"
            End If
        Next
        ' Each space followed by a space loses one, so a run of two spaces becomes one and a run
        ' of three becomes two.
        For A = 53 To Len(VP)
            If Mid(VP, A, 1) = " " Then
                If Mid(VP, A + 1, 1) = " " Then
                    VP = Mid(VP, 1, A) & Mid(VP, A + 2)
                End If
            End If
        Next
        ' With Version 200 an empty export is just the 51-character header, and any section adds
        ' at least four characters, so under 55 means nothing was found.
        If Len(VP) < 55 Then
            If Not Auto Then
                Msg = "Nothing to export."
                Main.CallMessage(1, 2, 2, "Export Voice Commands", "")
            End If
            VoiceExport = False
            Exit Function
        End If
        If Not Auto Then
            ' E counts phrases in columns 17 to 22 and F those in 24 to 29, shown as EN/DE.
            Msg = "Export " & E & "/" & F & " EN/DE Voice Alias and " & PC & " Patter Phrases and " & L & " Voice Modules?"
            Main.CallMessage(2, 12, 4, "Export Voice Commands", "")
            If MsgCode = 3 Then
                Return False
            End If
        End If
        ' The suggested file name is the user name plus today's date as MMddyyyy, and VP is the
        ' full file content.
        If SaveFile("cvf", "Voice", UserName & " " & Format(Today, "MMddyyyy"), VP, False) Then
            Return True
        Else
            Return False
        End If
    End Function
End Module
