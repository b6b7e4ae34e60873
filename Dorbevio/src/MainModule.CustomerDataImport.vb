' Imports a customer's data from another database file into the program's current database through
' Jet OLE DB. ImportFromBase asks which edition to import from and lets the user pick a .dat file.
' It then checks the file's stored version number, offers a backup of the current database and
' hands the file path to GetCustomerData. GetCustomerData reads the source through its own
' connection string and writes into the shared Connection, one section at a time: options and a
' 26-character code (only when Import is False), saved routines, manual calls, custom calls, voice
' settings and patter. Both methods talk to the user through Main.CallMessage, passing text in the
' shared Msg and branching on the MsgCode it leaves behind.
Imports Microsoft.Win32
Imports System.Data.OleDb

Partial Module MainModule

    Public Sub ImportFromBase()

        ' Every failing statement jumps to NoBase. NoBase sets MsgCode to 999 only while Step1 is
        ' 1, then resumes at the following statement, so a failed open of the chosen file is
        ' caught by the MsgCode test after ImportCon.Open, not by an exception.
        On Error GoTo NoBase

        Dim Level As String = ""
        Dim LastVersion, Step1 As Integer
        Dim OldPath, Filename As String
        OldPath = ""
        Filename = ""
        LastVersion = 0
        Dim ImportCon As OleDbConnection
        Dim ConnString As String
        Dim DataAdapter As OleDbDataAdapter
        Dim CustomProblem As Integer
        Dim CallarmaVersion As Boolean

        Dim ImportData As New DataSet

        Msg = "Select 'Version 2.0' to import from a Dorbevio 2 database."
        Msg &= vbNewLine & vbNewLine & "Select 'Version 1.26' to import from an Edition 1 database (1.26 and lower)."
        Main.CallMessage(2, 13, 4, "Select Edition", "")
        ' MsgCode 1 cancels, 3 selects Edition 1 and 4 selects Dorbevio 2. Code 2 changes nothing,
        ' so CallarmaVersion keeps its default False and the Dorbevio 2 path is taken.
        Select Case MsgCode
            Case 1
                Exit Sub
            Case 2
            Case 3
                'Version 1.26
                CallarmaVersion = True
            Case 4
                'Version 2.0
                CallarmaVersion = False
        End Select

        ' Step1 tells NoBase the stage: from here until the version check, an error sets MsgCode
        ' to 999.
        Step1 = 1

        Dim fb As New OpenFileDialog()
        Select Case CallarmaVersion
            Case True
                Level = "Old Dorbevio 1 Database"
                fb.InitialDirectory = "C:\Dorbevio"
            Case False
                Level = "Dorbevio 2 Database"
                fb.InitialDirectory = "C:\Dorbevio2"
        End Select

' re_open is the retry target for every failed check below; the dialog's file name is cleared each
' time, so a previous choice is not offered again.
re_open:

        fb.Title = "Select " & Level
        fb.FileName = ""
        fb.DefaultExt = ".dat"
        fb.Filter = "Database (.dat)|*.dat"

        OKBool = fb.ShowDialog()
        Filename = fb.FileName

        If OKBool = True Then
            'Reset this after error
            Msg = ""
            ' Right compares exactly, so a name ending in ".DAT" does not match ".dat" and is
            ' refused.
            If Right(Filename, 4) <> ".dat" Then
                Msg = "The selected file is not a Dorbevio database."
                Msg &= vbNewLine & vbNewLine & "Click 'OK' to retry, 'Cancel' to exit."
                Main.CallMessage(1, 3, 2, "ImportFromBase", "")
                If MsgCode = 1 Then Exit Sub
                GoTo re_open
            End If

            ' Scans backwards for the last backslash, so that C:\Dorbevio\Callbase.dat gives
            ' OldPath = Callbase.dat. With no backslash, OldPath stays empty and fails the
            ' Callbase test.
            Dim n As Integer = Len(Filename)
            'Extract the filename with its extension
            While n >= 1
                If Mid(Filename, n, 1) = "\" Then
                    OldPath = Mid(Filename, n + 1)
                    Exit While
                Else
                    n = n - 1
                End If
            End While

            'FileName always begins with "Callbase"
            If Mid(OldPath, 1, 8) <> "Callbase" Then
                Msg = OldPath & " does not have the standard Dorbevio database name. It may have been renamed by the user."
                Msg &= vbNewLine & vbNewLine & "Proceed?"
                Main.CallMessage(2, 13, 3, "ImportFromBase", "")
                ' MsgCode 1 exits, 2 carries on with the renamed file and 3 reopens the dialog;
                ' any other value also carries on.
                Select Case MsgCode
                    Case 1
                        Exit Sub
                    Case 2
                        'continue
                    Case 3
                        'retry
                        GoTo re_open
                End Select
            End If

        Else
' NoFile is also reached by GoTo when the chosen file is the database already in use or when
' opening it failed. MsgCode 4 reopens the dialog; anything else ends the import.
NoFile:
            'No file selected
            Msg = "No eligible database selected"
            Msg &= vbNewLine & vbNewLine & "Retry?"
            Main.CallMessage(2, 12, 4, "ImportFromBase", "")
            If MsgCode = 4 Then
                GoTo re_open
            Else
                Exit Sub
            End If
        End If

        'Connect to the selected database
        Dim PartOneString As String = "PROVIDER=Microsoft.Jet.OLEDB.4.0;"
        ' The string is built in the same form, with the same password DataPwd, as the current
        ' database, so it can be compared with Connection.ConnectionString.
        Dim PartTwoString As String = "Data Source = " & Filename & ";Persist Security Info=True;Jet OLEDB:Database Password=" & DataPwd
        ConnString = PartOneString & PartTwoString

        'Check for same connection
        If Connection.ConnectionString = ConnString Then
            ' An identical connection string means the user picked the database that is already
            ' open, which is handled like no file chosen.
            GoTo NoFile
        Else
            ImportCon = New OleDbConnection
            ImportCon.ConnectionString = ConnString
        End If

        'Check for existence of old database, incredible as it may seem
        MsgCode = 0
        ' If Open throws, NoBase sets MsgCode to 999 (Step1 is still 1) and resumes here at the
        ' next line, which catches it. The reset to 0 just before keeps an older 999 from being
        ' read as a failure.
        ImportCon.Open()
        If MsgCode = 999 Then GoTo NoFile

        Dim SQLstring As String = "SELECT OptID, Value from Options WHERE OptID=3;"
        ' The adapter builds its own connection from ConnString; the Value of OptID 3 is read as
        ' the database's version number.
        DataAdapter = New OleDbDataAdapter(SQLstring, ConnString)
        DataAdapter.Fill(ImportData, "OldOptions")

        LastVersion = ImportData.Tables("OldOptions").Rows(0).Item(1)

        Msg = ""
        ' A stored 126 or lower counts as Edition 1 and 200 or higher as Dorbevio 2. Values from
        ' 127 to 199 are refused for both choices.
        If CallarmaVersion = True And LastVersion > 126 Then Msg = "This is not an old Dorbevio Edition 1 database."
        If CallarmaVersion = False And LastVersion < 200 Then Msg = "This is not a Dorbevio 2 database."

        ' Both refusals share one retry prompt: MsgCode 4 reopens the dialog, anything else ends
        ' the import.
        If Msg <> "" Then
            Msg &= vbNewLine & vbNewLine & "Retry?"
            Main.CallMessage(2, 12, 4, "ImportFromBase", "")
            If MsgCode = 4 Then GoTo re_open
            Exit Sub
        End If

        ' From Step1 2 onward NoBase no longer sets MsgCode, so later errors simply skip the
        ' failing statement.
        Step1 = 2

        Msg = "You will be prompted to back up your current database before data is imported. "
        Msg &= vbNewLine & vbNewLine & "Please note name and location of this backup."
        Main.CallMessage(1, 2, 2, "ImportFromBase", "")

        ' Repeats until DataBackup reports success or the user decides: MsgCode 1 aborts, 3 runs
        ' the backup again, and 2 or any other value proceeds without a backup.
        Do
            If DataBackup() = False Then
                Msg = "Your current database has not been backed up."
                Msg &= vbNewLine & vbNewLine & "Proceed anyway?"
                Main.CallMessage(2, 13, 3, "ImportFromBase", "")
                Select Case MsgCode
                    Case 1
                        Exit Sub
                    Case 2
                        Exit Do
                    Case 3
                        'retry
                    Case Else
                        Exit Do
                End Select
            Else
                Exit Do
            End If
        Loop

        ' True selects the import behaviour of GetCustomerData: the options block is skipped, and
        ' the voice step offers to back up the current voice settings first.
        CustomProblem = GetCustomerData(Filename, True)

        Exit Sub

NoBase:

        If Step1 = 1 Then MsgCode = 999
        Resume Next

    End Sub

    ''' <summary>
    ''' Copies customer data from the database at OldPath into the current Connection. It returns
    ''' how many statements failed after the early stage (a nonzero CallsImport result also counts
    ''' as one), or -1 if an error occurs while EarlyStage is True. Routines, manual calls and
    ''' patter whose name or text already exists in the current database are not added again.
    ''' </summary>
    Function GetCustomerData(ByVal OldPath As String, ByVal Import As Boolean) As Integer
        Dim ImportCon As OleDbConnection
        Dim Level As String = ""
        Dim ConnString As String, EarlyStage As Boolean
        Dim NewCode As String = ""
        Dim OldCode As String = ""
        Dim NewDecoded As String
        Dim LastVersion, Step1 As Integer
        Dim DataAdapter, OldAdapter As OleDbDataAdapter
        Dim OldData, ImportData As New DataSet
        Dim ImportRow As DataRow
        Dim AreYouSure As Boolean

        Dim CustomProblems As Integer
        Dim PartOneString, PartTwoString As String
        Dim MaxRow As Integer
        Dim Results As Integer
        Dim ModName As String = ""
        Dim ModID As Integer
        Dim TransferCustom As Boolean
        Dim ImportNow As Boolean
        Dim i, j, n As Integer
        Dim FilterRows() As DataRow

        ' Until EarlyStage turns False, any error returns -1. Afterwards the handler counts the
        ' error in CustomProblems and resumes, so one bad section does not stop the rest.
        On Error GoTo CRITICAL_FAILURE

        CustomProblems = 0
        TestItem("getting custom data")

        EarlyStage = True

        'Open the database
        PartOneString = "PROVIDER=Microsoft.Jet.OLEDB.4.0;"
        PartTwoString = "Data Source = " & OldPath & ";Persist Security Info=True;Jet OLEDB:Database Password=" & DataPwd
        ConnString = PartOneString & PartTwoString
        ImportCon = New OleDbConnection
        ImportCon.ConnectionString = ConnString
        ImportCon.Open()

        Step1 = 1

        'Pick up a whole lot of single-row files
        Dim SQLstring As String = "SELECT OptID, Text, Value from Options WHERE OptID=3 or OptID=14 or OptID=15 or OptID=17 or OptID=18 " & _
            " or OptID=19 or OptID=20 or OptID=21 or OptID=23 or OptID=24 ORDER BY OptID ASC;"
        ' ORDER BY OptID fixes the row positions used below: row 0 is OptID 3, 1 is 14, 2 is 15, 3
        ' is 17, 4 is 18, 5 is 19, 6 is 20, 7 is 21, 8 is 23 and 9 is 24, provided each ID exists
        ' in both databases. Column 1 is Text and column 2 is Value.
        OldAdapter = New OleDbDataAdapter(SQLstring, ConnString)
        OldAdapter.Fill(OldData, "OldOptions")

        Step1 = 2

        ' The same query runs against the current database, giving matching rows that can be
        ' edited and written back through this adapter.
        DataAdapter = New OleDbDataAdapter(SQLstring, Connection)
        DataAdapter.Fill(ImportData, "NewOptions")

        ' The Value of OptID 3 in the source gates later sections. Below 110 there is no Rectangle
        ' pass, below 123 no manual calls, and below 120 no voice settings or patter.
        LastVersion = OldData.Tables("OldOptions").Rows(0).Item(2)

        ' Only a call with Import False copies option texts and reconciles the 26-character code.
        ' This block runs while EarlyStage is True, so an error here ends the function with -1.
        If Import = False Then

            Step1 = 3

            Dim ImportBuilder As New OleDbCommandBuilder(DataAdapter)
            ' Bracket quoting lets the generated UPDATE use column names such as Text and Value.
            ImportBuilder.QuotePrefix = "["
            ImportBuilder.QuoteSuffix = "]"

            ' The texts of OptIDs 14, 15, 17 and 18 are overwritten with the source values.
            ImportData.Tables("NewOptions").Rows(1).Item(1) = OldData.Tables("OldOptions").Rows(1).Item(1)
            ImportData.Tables("NewOptions").Rows(2).Item(1) = OldData.Tables("OldOptions").Rows(2).Item(1)
            ImportData.Tables("NewOptions").Rows(3).Item(1) = OldData.Tables("OldOptions").Rows(3).Item(1)
            ImportData.Tables("NewOptions").Rows(4).Item(1) = OldData.Tables("OldOptions").Rows(4).Item(1)

            ' OptID 21 receives today's date in MM/dd/yyyy form.
            ImportData.Tables("NewOptions").Rows(7).Item(1) = Format(Today, "MM/dd/yyyy")

            Level = OldData.Tables("OldOptions").Rows(6).Item(1).ToString
            NewCode = ImportData.Tables("NewOptions").Rows(6).Item(1).ToString

            ' The source code from OptID 20 is copied only when it has exactly 26 characters and
            ' the current one is empty. NewCode keeps that empty value, so the 26-and-26 branch
            ' below is skipped in that case.
            If Len(Level) = 26 And NewCode = "" Then
                ImportData.Tables("NewOptions").Rows(6).Item(1) = Level
            End If

            'Transfer the remaining options if present
            On Error Resume Next
            ' Resume Next lets a missing row for OptID 19, 23 or 24 skip its copy instead of
            ' ending the function with -1.
            If IsNothing(OldData.Tables("OldOptions").Rows(5).Item(1)) = False Then
                ImportData.Tables("NewOptions").Rows(5).Item(1) = OldData.Tables("OldOptions").Rows(5).Item(1)
            End If

            If IsNothing(OldData.Tables("OldOptions").Rows(8).Item(1)) = False Then
                ImportData.Tables("NewOptions").Rows(8).Item(1) = OldData.Tables("OldOptions").Rows(8).Item(1)
            End If

            If IsNothing(OldData.Tables("OldOptions").Rows(9).Item(1)) = False Then
                ImportData.Tables("NewOptions").Rows(9).Item(1) = OldData.Tables("OldOptions").Rows(9).Item(1)
            End If
            On Error GoTo CRITICAL_FAILURE
            Step1 = 5

            ' EncryptCode with False turns the stored codes into the form whose character
            ' positions are tested below; True turns a built code back before it is saved.
            OldCode = EncryptCode(Level, False)
            NewDecoded = EncryptCode(NewCode, False)
            TestItem("old " & OldCode)
            TestItem("new " & NewDecoded)
            If Len(Level) = 26 And Len(NewCode) = 26 Then
                ' Val gives 0 for "00" and also for text that does not start with digits, so both
                ' count as the unlicensed case.
                If Val(Mid(OldCode, 17, 2)) = 0 Then
                    'Use older level
                    TestItem("unlicensed basic")
                    'Create the basic version of the new code, based on the old
                    If CInt(Mid(OldCode, 9, 4)) < 9000 Then
                        ' Characters 9-12 decide how much of the source code is kept. For example,
                        ' "1234" is below 9000, so characters 1-12 come from the source and 13-26
                        ' from the current code, while "9500" keeps only characters 1-8. CInt
                        ' raises an error on non-numeric text there, which at this stage returns
                        ' -1.
                        NewDecoded = Mid(OldCode, 1, 12) & Mid(NewDecoded, 13)
                    Else
                        NewDecoded = Mid(OldCode, 1, 8) & Mid(NewDecoded, 9)
                    End If
                    'Save the new code in the registry
                    NewCode = EncryptCode(NewDecoded, True)
                    ' SaveSetting writes the result under the current user's VB and VBA Program
                    ' Settings registry key, not into the Options table.
                    SaveSetting("vbapp", "vbcd", "wfuser", NewCode)

                Else
                    'New code already there
                    If Val(Mid(OldCode, 9, 4)) > 9000 And Val(Mid(NewDecoded, 9, 4)) > 9000 Then
                        TestItem("both try-outs")
                        ' This notice needs characters 9-12 above 9000 in both codes; it appends
                        ' the Text of OptID 17 as the activation code.
                        Msg = "Your Dorbevio is a try-out and you have downloaded another try-out. "
                        Msg &= "Your installation will be upgraded, but the time-limit will not be changed. "
                        Msg &= "To request an extension, contact support@helpdesk.example and submit your activation code "
                        Msg &= OldData.Tables("OldOptions").Rows(3).Item(1).ToString
                        Main.CallMessage(1, 2, 2, "DatConnect", "")
                    End If
                    ' OptID 19 receives the source code as stored (Level), not its decoded form.
                    ImportData.Tables("NewOptions").Rows(5).Item(1) = Level
                End If
            End If

            Step1 = 7

            ' Writes all option changes in one call; rows left untouched produce no UPDATE.
            DataAdapter.Update(ImportData, "NewOptions")

            ' When characters 17-18 of the decoded source code read as 0, routines, calls, voices
            ' and patter are not transferred at all.
            If Val(Mid(OldCode, 17, 2)) = 0 Then
                'Old version not licensed; nothing more to do here
                TestItem("old not licensed")
                Return CustomProblems
            End If

        End If

        ' From here on, errors are counted rather than fatal.
        EarlyStage = False
        Step1 = 0

GET_PERMISSION:

        Msg = "Do you want to transfer CUSTOMIZED MATERIAL (Routines, Manual and Custom Calls, Voice Settings)?"
        ' MsgCode 3 leads to a confirmation: answering 3 again re-asks, anything else skips every
        ' section. Code 5 turns on per-section prompts. Any other value leaves TransferCustom
        ' False, so every section is transferred without further questions.
        Main.CallMessage(2, 28, 4, "Transfer", "")
        Select Case MsgCode
            Case 3
                TestItem("no transfer")
                Msg = "Customoized Material will not be transferred!"
                Msg &= vbNewLine & vbNewLine & "Proceed?"
                Main.CallMessage(2, 12, 4, "DatConnect", "")
                If MsgCode = 3 Then
                    GoTo GET_PERMISSION
                Else
                    GoTo Finished
                End If
            Case 5
                TestItem("transfer selected items")
                TransferCustom = True
        End Select

        '-----------------------------------------------------------Get saved routines now
        SQLstring = "SELECT * FROM Modules WHERE ModID > 0 ORDER BY ModID"
        ' Level names the current routine pass. SKIPRECT and SKIPMODULES read it to tell the
        ' Square pass (table Modules) from the Rectangle pass (table HexModules).
        Level = "Square"

        'Prepare adapter, grab records in the dataset, not important how many
        OldAdapter = New OleDbDataAdapter(SQLstring, ConnString)

        OldData = New DataSet
        OldAdapter.Fill(OldData, "Modules")
        ' With no source routines there is nothing to ask about or copy; the Rectangle check still
        ' follows, because Level stays Square.
        If OldData.Tables("Modules").Rows.Count = 0 Then
            TestItem("no Square modules")
            GoTo SKIPMODULES
        End If

SKIPRECT:

        ' Confirming a refusal skips only this pass: Square jumps to the Rectangle check,
        ' Rectangle to manual calls. Answering 3 to the confirmation asks the first question
        ' again.
        If TransferCustom = True Then
            Msg = "Do you want to transfer saved Routines for" & vbNewLine & vbNewLine & UCase(Level) & "?"
            Main.CallMessage(2, 12, 4, "GetCustomData", "")
            If MsgCode = 3 Then
                Msg = "Saved Routines for " & Level & " will not be transferred!"
                Msg &= vbNewLine & vbNewLine & "Proceed?"
                Main.CallMessage(3, 12, 4, "GetCustomData", "")
                If MsgCode = 3 Then
                    GoTo SKIPRECT
                Else
                    If Level = "Square" Then
                        TestItem("skip " & Level & " modules")
                        GoTo SKIPMODULES
                    Else
                        TestItem("skip " & Level & " modules")
                        GoTo SKIPMANMOVE
                    End If
                End If
            End If
        End If

        'Fetch the import data, if any
        DataAdapter = New OleDbDataAdapter(SQLstring, Connection)
        ' SQLstring still holds this pass's query, so the current rows come from the same table
        ' (Modules or HexModules). The DataSet table is called Modules in both passes.
        ImportData = New DataSet
        DataAdapter.Fill(ImportData, "Modules")
        ImportNow = False
        ModID = 0
        MaxRow = ImportData.Tables("Modules").Rows.Count
        If MaxRow > 0 Then
            ' Rows are ordered by ModID, so the last row holds the largest. New routines continue
            ' from there: a last ModID of 12 gives 13, 14 and so on, and an empty table starts at
            ' 1.
            ModID = ImportData.Tables("Modules").Rows(MaxRow - 1).Item(0)
            ImportNow = True
        End If


        Results = 0
        For j = 0 To OldData.Tables("Modules").Rows.Count - 1

            'Comapare current old and import modules
            ModName = OldData.Tables("Modules").Rows(j).Item(4).ToString
            'Compare to current modules
            If ImportNow = True Then
                ' Routines are matched by the name in column 4. Rows added in earlier iterations
                ' sit in the same table, so a name repeated in the source is added only once, as
                ' long as the current table was not empty at the start (ImportNow).
                For i = 0 To ImportData.Tables("Modules").Rows.Count - 1
                    If ModName = ImportData.Tables("Modules").Rows(i).Item(4).ToString Then
                        GoTo LOOPMODULES
                    End If
                Next
            End If

            ModID = ModID + 1
            Results = Results + 1

            ' Column 0 gets the new ModID and columns 1-8 are copied unchanged, so both tables
            ' need that layout.
            ImportRow = ImportData.Tables("Modules").NewRow
            ImportRow.Item(0) = ModID
            For n = 1 To 8
                ImportRow.Item(n) = OldData.Tables("Modules").Rows(j).Item(n)
            Next
            ImportData.Tables("Modules").Rows.Add(ImportRow)

LOOPMODULES:

        Next

        ' The command builder derives the INSERT for the added rows from the adapter's SELECT;
        ' Update only sends rows in the Added state.
        Dim CheckoutPerm As New OleDbCommandBuilder(DataAdapter)
        CheckoutPerm.QuotePrefix = "["
        CheckoutPerm.QuoteSuffix = "]"

        DataAdapter.Update(ImportData, "Modules")
        TestItem(Results & " " & Level & " modules")

SKIPMODULES:

        '----------------------------------------------------------------Exceptions
        'Rectangle modules
        If LastVersion > 109 And Level = "Square" Then
            ' Runs once after the Square pass, only for source versions above 109. Setting Level
            ' to Rectangle keeps SKIPMODULES from starting a third pass, and an empty HexModules
            ' table goes straight on to manual calls.
            SQLstring = "SELECT * FROM HexModules WHERE ModID > 0 ORDER BY ModID"
            Level = "Rectangle"
            'Prepare adapter, grab records in the dataset, not important how many
            OldAdapter = New OleDbDataAdapter(SQLstring, ConnString)
            OldData = New DataSet
            OldAdapter.Fill(OldData, "Modules")
            If OldData.Tables("Modules").Rows.Count > 0 Then
                GoTo SKIPRECT
            Else
                TestItem("no rectangle modules")
            End If
        End If

SKIPMANMOVE:

        '---------------------------------------------------------------Manual moves
        If LastVersion < 123 Then
            'Older version didn't have these files; same as no files
            GoTo SKIPVOICE
        End If

        ' Manual calls are matched by the name in column 7 and copied as columns 1-7; column 0,
        ' the ID, is not set here.
        SQLstring = "SELECT * FROM ManMoves ORDER BY ID ASC;"

        OldAdapter = New OleDbDataAdapter(SQLstring, ConnString)
        OldData = New DataSet
        OldAdapter.Fill(OldData, "ManMoves")
        If OldData.Tables("ManMoves").Rows.Count = 0 Then
            TestItem("no manual moves")
            GoTo SKIPVOICE
        End If

GET_PERM:

        If TransferCustom = True Then
            Msg = "Do you want to transfer saved Manual Calls?"
            Main.CallMessage(2, 12, 4, "GetCustomData", "")
            If MsgCode = 3 Then
                Msg = "Saved Manual Calls will not be transferred!"
                Msg &= vbNewLine & vbNewLine & "Proceed?"
                Main.CallMessage(3, 12, 4, "GetCustomData", "")
                If MsgCode = 3 Then
                    GoTo GET_PERM
                Else
                    TestItem("skip manual moves")
                    GoTo SKIPVOICE
                End If
            End If
        End If

        DataAdapter = New OleDbDataAdapter(SQLstring, Connection)
        ImportData = New DataSet
        DataAdapter.Fill(ImportData, "ManMoves")
        ImportNow = False
        If ImportData.Tables("ManMoves").Rows.Count > 0 Then
            ImportNow = True
        End If

        Results = 0
        For j = 0 To OldData.Tables("ManMoves").Rows.Count - 1
            'Dont check for ID
            ModName = OldData.Tables("ManMoves").Rows(j).Item(7).ToString
            ' A name starting with a digit is skipped as a leftover from the revised manual mode;
            ' AreYouSure lets the notice appear only once per run.
            If IsNumeric(Mid(ModName, 1, 1)) = True Then
                'Leftover from revised manmodes
                If AreYouSure = False Then
                    Msg = "Manual Mode has been revised 11/2018. Older Manual Calls will not be transferred."
                    Main.CallMessage(1, 2, 2, "GetCustomData", "")
                    AreYouSure = True
                End If
                GoTo LOOPMANMOVE
            End If
            If ImportNow = True Then
                For i = 0 To ImportData.Tables("ManMoves").Rows.Count - 1
                    If ModName = ImportData.Tables("ManMoves").Rows(i).Item(7).ToString Then
                        GoTo LOOPMANMOVE
                    End If
                Next
            End If
            ImportRow = ImportData.Tables("ManMoves").NewRow
            For n = 1 To 7
                ImportRow.Item(n) = OldData.Tables("ManMoves").Rows(j).Item(n)
            Next
            ImportData.Tables("ManMoves").Rows.Add(ImportRow)
            TestItem(Results & " manual moves")
LOOPMANMOVE:
        Next
        Dim OtherImportBuilder As New OleDbCommandBuilder(DataAdapter)
        OtherImportBuilder.QuotePrefix = "["
        OtherImportBuilder.QuoteSuffix = "]"
        DataAdapter.Update(ImportData, "ManMoves")

SKIPVOICE:

        '---------------------------------------------------------------Custom calls
        If TransferCustom = True Then
            Msg = "Do you want to transfer Custom Calls?"
            Main.CallMessage(2, 12, 4, "GetCustomData", "")
        End If
        ' Without selective transfer, no question is asked and the Or is already true. CallsImport
        ' gets the source connection string, and a nonzero result counts as one problem.
        If TransferCustom = False Or MsgCode <> 3 Then
            If CallsImport(ConnString, False) <> 0 Then CustomProblems = CustomProblems + 1
        End If

NEWVOICES:

        '---------------------------------------------------------------Voices
        If LastVersion < 120 Then GoTo FINISHED

        ' The question's wording depends on Import. Answering 3 and then confirming skips both
        ' voices and patter, while 3 at the confirmation asks again.
        If TransferCustom = True Then
            If Import = True Then
                Msg = "Do you want to replace customized Voice Settings with those from the import database?"
            Else
                Msg = "Do you want to transfer customized Voice Settings from the previous database?"
            End If
            Main.CallMessage(2, 12, 4, "GetCustomData", "")
            If MsgCode = 3 Then
                TestItem("skip voice settings")
                Msg = "Customized Voice Settings will not be transferred!"
                Msg &= vbNewLine & vbNewLine & "Proceed?"
                Main.CallMessage(3, 12, 4, "GetCustomData", "")
                If MsgCode = 3 Then
                    GoTo NEWVOICES
                Else
                    GoTo FINISHED
                End If
            End If
        End If

        If Import = True Then
            ' For an import, the current voice settings are backed up first. On failure, MsgCode 3
            ' returns to NEWVOICES, which repeats the question when prompts are on and otherwise
            ' retries the backup; any other answer goes ahead.
            If VoiceExport(True) = True Then
                Msg = "A backup copy of the current Voice Settings has been placed in"
                Msg &= vbNewLine & vbNewLine & crtdir & "Archive."
                Main.CallMessage(1, 2, 2, "GetCustomData", "")
            Else
                Msg = "Could not back up your current Voice Settings."
                Msg &= vbNewLine & vbNewLine & "Continue anyway?"
                Main.CallMessage(2, 12, 2, "GetCustomData", "")
                If MsgCode = 3 Then GoTo NEWVOICES
            End If
        End If

        SQLstring = "SELECT CallID, SpkCheck, Voice1, Voice2, Voice3, Voice4, Voice5, Voice6, SpkCheckDE, " & _
            "Voice1DE, Voice2DE, Voice3DE, Voice4DE, Voice5DE, Voice6DE FROM Calls ORDER BY CallID ASC;"

        'Prepare adapter, grab records in the dataset, not important how many
        OldAdapter = New OleDbDataAdapter(SQLstring, ConnString)
        OldData = New DataSet
        OldAdapter.Fill(OldData, "Alias")

        ' The same columns are read from the current database. Source values are written only into
        ' rows that already exist there.
        DataAdapter = New OleDbDataAdapter(SQLstring, Connection)
        ImportData = New DataSet
        DataAdapter.Fill(ImportData, "Alias")

        Dim Update0 As New OleDbCommandBuilder(DataAdapter)
        Update0.QuotePrefix = "["
        Update0.QuoteSuffix = "]"

        'Setup data fields via common field CallID

        Results = 0
        For j = 0 To OldData.Tables("Alias").Rows.Count - 1
            ModID = OldData.Tables("Alias").Rows(j).Item(0)
            ' Rows are paired by CallID: source CallID 42 updates columns 1-14 (SpkCheck through
            ' Voice6DE) of the current row with CallID 42. A source CallID with no current row is
            ' ignored, and no row is added.
            FilterRows = ImportData.Tables("Alias").Select("CallID = " & ModID)
            If FilterRows.Count > 0 Then
                For i = 1 To 14
                    FilterRows(0).Item(i) = OldData.Tables("Alias").Rows(j).Item(i)
                Next
            End If
        Next

        TestItem(Results & " voice settings")
        DataAdapter.Update(ImportData, "Alias")

        'Custom patter
        Level = "Patter"
        ' Patter is transferred in two passes over one table, first IDs 1-1499 as Patter, then IDs
        ' above 1500 as Mini-Modules. Level tells SKIPPATTER which pass just ran.
        SQLstring = "SELECT * FROM Patter WHERE ID > 0 AND ID < 1500 ORDER BY ID ASC;"
        'Prepare adapter, grab records in the dataset, not important how many
        OldAdapter = New OleDbDataAdapter(SQLstring, ConnString)
        OldData = New DataSet
        OldAdapter.Fill(OldData, "Patter")

        If OldData.Tables("Patter").Rows.Count = 0 Then GoTo SKIPPATTER

LOOPPATTER:

        ' LOOPPATTER serves both passes; SQLstring selects the same ID range from the current
        ' database.
        DataAdapter = New OleDbDataAdapter(SQLstring, Connection)
        ImportData = New DataSet
        DataAdapter.Fill(ImportData, "Patter")

        'Get a new ID if import file has content
        MaxRow = ImportData.Tables("Patter").Rows.Count
        ' New IDs continue from the last and largest ID in the current range, so that 230 gives
        ' 231.
        If MaxRow > 0 Then
            ModID = ImportData.Tables("Patter").Rows(MaxRow - 1).Item(0)
            ImportNow = True
        End If

        Results = 0
        For j = 0 To OldData.Tables("Patter").Rows.Count - 1
            'Search for existing record
            ModName = OldData.Tables("Patter").Rows(j).Item(1).ToString
            If ImportNow = True Then
                For i = 0 To ImportData.Tables("Patter").Rows.Count - 1
                    ' Only column 1, the patter text, is compared and copied; a text already
                    ' present is not added again.
                    If ModName = ImportData.Tables("Patter").Rows(i).Item(1).ToString Then
                        GoTo LOOPPATTER2
                    End If
                Next
            End If
            ModID = ModID + 1
            ImportRow = ImportData.Tables("Patter").NewRow
            ImportRow.Item(0) = ModID
            ImportRow.Item(1) = OldData.Tables("Patter").Rows(j).Item(1)
            ImportData.Tables("Patter").Rows.Add(ImportRow)
LOOPPATTER2:
        Next
        TestItem(Results & " " & Level)
        Dim NewModBuilder As New OleDbCommandBuilder(DataAdapter)
        NewModBuilder.QuotePrefix = "["
        NewModBuilder.QuoteSuffix = "]"
        DataAdapter.Update(ImportData, "Patter")
SKIPPATTER:
        ' After the first pass Level is Patter, so the Mini-Modules pass is set up. After the
        ' second pass Level is Mini-Modules and the function finishes. An empty source range also
        ' finishes.
        If Level <> "Mini-Modules" Then
            SQLstring = "SELECT * FROM Patter WHERE ID > 1500 ORDER BY ID ASC;"
            Level = "Mini-Modules"
            'Prepare adapter, grab records in the dataset, not important how many
            OldAdapter = New OleDbDataAdapter(SQLstring, ConnString)
            OldData = New DataSet
            OldAdapter.Fill(OldData, "Patter")
            If OldData.Tables("Patter").Rows.Count = 0 Then GoTo FINISHED
            GoTo LOOPPATTER
        End If

FINISHED:

        Return CustomProblems

CRITICAL_FAILURE:

        ' Step1 in the logged text shows where the early failure happened: 0 opening the source, 1
        ' reading its options, 2 reading the current options, and 3, 5 or 7 inside the options
        ' block.
        If EarlyStage = True Then
            'Dont know what to do here
            TestItem("critical error " & Step1 & " getting custom data")
            GetCustomerData = -1
            Exit Function
        Else
            CustomProblems = CustomProblems + 1
            ' Resume Next continues with the statement after the one that failed, so the remaining
            ' sections still run.
            Resume Next
        End If

    End Function

End Module
