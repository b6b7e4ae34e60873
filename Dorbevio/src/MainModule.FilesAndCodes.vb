' Exports custom calls into a password-protected Jet archive file, lets the user pick, read, save
' and delete files in the Archive folder under crtdir, backs up and restores the routine list, and
' scrambles, checks and decodes the codes and keys used for activation. Each dialog step follows
' the same order: set the shared Msg text, call Main.CallMessage, then read the reply from the
' shared MsgCode. Errors are handled with On Error, so most methods carry on after a failing
' statement rather than raising to the caller. ExClear and FlowClear reset slices of the shared
' ExFrames and FlowFrames arrays to zero, zero and -1.
Imports Microsoft.Win32
Imports System.IO
Imports System.Data.OleDb
Imports System.Windows
Partial Module MainModule

    ''' <summary>
    ''' On success it returns the number of errors skipped while copying rows, so a clean export
    ''' also returns 0, the same value as an empty source, a cancelled prompt or a failed open or
    ''' write.
    ''' </summary>
    Public Function CallsExport() As Integer
        Dim SelectID, SkippedErrors, LastMvID, CurrentMvID, test As Integer
        Dim newdbfile, provider, source, destination As String
        Dim ccmdbuild, mmobuild As OleDbCommandBuilder
        Dim conNew As OleDbConnection
        Dim ccmdapt, mmoapt, addcalapt, addmvapt As OleDbDataAdapter
        Dim ccmdset, mmoset, addcalset, addmvset As DataSet
        Dim addcalrow, addmvrow As DataRow
        Dim ccmmorowset As DataSet = New DataSet
        ccmdset = New DataSet
        mmoset = New DataSet
        addmvset = New DataSet
        On Error GoTo Exch
        Dim RowCount, A, i, k, m As Integer
        Dim sql As String = ""
        newdbfile = crtdir & "Archive\Custom Calls " & UserName & ".ccf"
        ' Source rows are read from the current Connection in CallID order, so calls are added to
        ' the export in that order.
        sql = "SELECT * FROM Calls WHERE CGroup = 8 AND VAR > -1 ORDER BY CallID ASC;"
        ccmdapt = New OleDbDataAdapter(sql, Connection)
        ccmdapt.Fill(ccmmorowset, "CustomCalls")
        RowCount = ccmmorowset.Tables("CustomCalls").Rows.Count
        ' With no matching rows the method stops here, before the archive file is touched.
        If RowCount = 0 Then
            Msg = "No Custom Calls have been found in the current database."
            Main.CallMessage(1, 2, 2, "Export Custom Calls", "")
            Return 0
        End If
        Msg = "Custom Calls will be exported to " & vbNewLine & newdbfile
        Msg = Msg & vbNewLine & vbNewLine & "Existing data in this file will be replaced. -Continue?"
        Main.CallMessage(2, 12, 4, "Export Custom Calls", "")
        ' A reply code of 3 ends the export before any existing file is deleted.
        If MsgCode = 3 Then Return 0
        ' Deletion happens only when a path returned by GetFiles equals newdbfile exactly, because
        ' CopyFile below is called without an overwrite flag.
        For Each name As String In My.Computer.FileSystem.GetFiles(crtdir & "Archive")
            If name = newdbfile Then
                My.Computer.FileSystem.DeleteFile(name)
                Exit For
            End If
        Next
        ' Blank.dat serves as the template for the new file; SkippedErrors still holds its default
        ' 0 here, so an error in this step is counted and skipped rather than reported.
        My.Computer.FileSystem.CopyFile(crtdir & "/Blank.dat", newdbfile)
        provider = "PROVIDER=Microsoft.Jet.OLEDB.4.0;"
        ' The Jet 4.0 provider opens the copy using the password held in DataPwd.
        source = "Data Source = " & newdbfile & ";Persist Security Info=True;Jet OLEDB:Database Password=" & DataPwd
        conNew = New OleDbConnection
        conNew.ConnectionString = provider & source
        ' SkippedErrors is -1 only while the file is being opened and while the results are written.
        ' An error at those points reports failure and returns 0. Any other error adds one and
        ' resumes at the next statement.
        SkippedErrors = -1
        conNew.Open()
        SkippedErrors = 0
        'Copy selected calls from current database to call export database
        sql = "SELECT * FROM Calls;"
        ' Filling from the new file's own Calls table gives ccmdset the target schema, and the
        ' command builder then generates the INSERT used by Update; brackets quote column names
        ' that could clash with SQL keywords.
        ccmdapt = New OleDbDataAdapter(sql, conNew)
        ccmdapt.Fill(ccmdset, "CustomCalls")
        ccmdbuild = New OleDbCommandBuilder(ccmdapt)
        ccmdbuild.QuotePrefix = "["
        ccmdbuild.QuoteSuffix = "]"
        sql = "SELECT * FROM Moves;"
        mmoapt = New OleDbDataAdapter(sql, conNew)
        mmoapt.Fill(addmvset, "Moves")
        mmobuild = New OleDbCommandBuilder(mmoapt)
        mmobuild.QuotePrefix = "["
        mmobuild.QuoteSuffix = "]"
        ' Columns 0 to 29 are copied one by one, so the Calls table must have at least 30 columns
        ' in both databases.
        For k = 0 To ccmmorowset.Tables("CustomCalls").Rows.Count - 1
            SelectID = ccmmorowset.Tables("CustomCalls").Rows(k).Item(0)
            addcalrow = ccmdset.Tables("CustomCalls").NewRow()
            addcalrow(0) = SelectID
            For i = 1 To 29
                addcalrow(i) = ccmmorowset.Tables("CustomCalls").Rows(k).Item(i)
            Next i
            ccmdset.Tables("CustomCalls").Rows.Add(addcalrow)
            'Copy related moves
            sql = "SELECT * FROM Moves WHERE CallID = " & SelectID & " ORDER BY MvID ASC;"
            addmvapt = New OleDbDataAdapter(sql, Connection)
            mmoset = New DataSet
            addmvapt.Fill(mmoset, "Moves")
            For m = 0 To mmoset.Tables("Moves").Rows.Count - 1
                CurrentMvID = mmoset.Tables("Moves").Rows(m).Item(2)
                addmvrow = addmvset.Tables("Moves").NewRow()
                For i = 0 To 5
                    addmvrow(i) = mmoset.Tables("Moves").Rows(m).Item(i)
                Next i
                addmvset.Tables("Moves").Rows.Add(addmvrow)
            Next m
        Next k
        ' The skipped-error count is saved before SkippedErrors goes back to -1, so an error
        ' raised by either Update reports failure instead of being counted.
        RowCount = SkippedErrors
        SkippedErrors = -1
        ' Calls are written before Moves, and the new connection is closed only after both writes.
        ccmdapt.Update(ccmdset, "CustomCalls")
        mmoapt.Update(addmvset, "Moves")
        conNew.Close()
        Return RowCount
Exch:
        ' Only the open and the final writes lead here with -1; the branch closes the connection
        ' if it was created and returns 0.
        If SkippedErrors = -1 Then
            Msg = "Could not create new file for exporting Custom Calls."
            Main.CallMessage(1, 2, 2, "Export Custom Calls", "")
            If conNew IsNot Nothing Then conNew.Close()
            Return 0
        Else
            SkippedErrors = SkippedErrors + 1
        End If
        ' Resume Next continues with the statement after the one that failed, so a bad row is
        ' dropped and the loop goes on.
        Resume Next
    End Function
    ''' <summary>
    ''' Returns the chosen path when ext is "ccf", the whole file text for any other extension, and
    ''' an empty string on cancel or failure.
    ''' </summary>
    Public Function OpenFile(ext As String, type As String) As String
        Dim dlg As OpenFileDialog
        Dim input As StreamReader
        Dim TextLine, FileName As String
        TextLine = ""
        FileName = ""
        On Error GoTo TryError
        dlg = New OpenFileDialog
Chk:
        dlg.Title = "Select Dorbevio " & type & " File"
        dlg.FileName = ""
        dlg.InitialDirectory = crtdir & "Archive"
        dlg.DefaultExt = "." & ext
        dlg.Filter = type & " File (." & ext & ")|*." & ext
        ' A cancelled dialog falls through to the "not a Dorbevio file" prompt, which also offers
        ' a retry.
        If dlg.ShowDialog() = True Then
            FileName = dlg.FileName
            If FileName = "" Then GoTo NoFile
            Msg = ""
            ' The check compares the last four characters, so it matches only three-letter
            ' extensions; for ext "ccf" a name must end in ".ccf".
            If Right(FileName, 4) = "." & ext Then GoTo ReadFile
        End If
        Msg = "The selected file is not a Dorbevio " & type & " File."
        Msg = Msg & vbNewLine & vbNewLine & "Click 'OK' to retry, 'Cancel' to exit."
        Main.CallMessage(1, 3, 2, "Open File", "")
        ' A reply code of 1 leaves with an empty string; any other reply shows the dialog again.
        If MsgCode = 1 Then Return ""
        GoTo Chk
NoFile:
        Msg = "No file selected"
        Msg = Msg & vbNewLine & vbNewLine & "Retry?"
        Main.CallMessage(2, 12, 4, "Open File", "")
        ' A reply code of 4 retries; any other reply falls into TryError, which shows the failure
        ' message and returns an empty string.
        If MsgCode = 4 Then GoTo Chk
        GoTo TryError
ReadFile:
        ' A .ccf file is the Jet database written by CallsExport, so only its path is returned and
        ' it is not read as text.
        If ext = "ccf" Then Return FileName
        input = New StreamReader(FileName)
        Using input
            TextLine = input.ReadToEnd()
        End Using
        Return TextLine
TryError:
        Msg = "Could not open or read file."
        Main.CallMessage(1, 2, 2, "Open File", "")
        Return ""
    End Function
    ''' <summary>
    ''' The extension is added once before the Chk label, so a retry from CheckNm does not add it
    ''' again; for example "Set1" with "txt" stays "Set1.txt".
    ''' </summary>
    Public Function SaveFile(ext As String, type As String, filename As String, content As String, Overwrite As Boolean) As Boolean
        Dim path As String
        Dim nwrite As Boolean
        path = crtdir & "Archive"
        nwrite = True
        On Error GoTo CheckNm
        filename = filename & "." & ext
Chk:
        ' When the file exists, nwrite becomes False and the "saved" notice below is skipped.
        ' Without Overwrite, reply 3 cancels and reply 4 deletes the file; any other reply goes
        ' on, and the StreamWriter below still replaces the file.
        If File.Exists(path & "\" & filename) Then
            nwrite = False
            If Not Overwrite Then
                Msg = filename & " already exists in " & path
                Msg = Msg & vbNewLine & vbNewLine & "Do you want to overwrite this file?"
                Main.CallMessage(2, 12, 3, "SaveFile", "")
                Select Case MsgCode
                    Case 3
                        Return False
                    Case 4
                        My.Computer.FileSystem.DeleteFile(path & "\" & filename)
                End Select
            End If
        End If
        ' The Archive folder is created only when it is missing, just before the write that needs
        ' it.
        If Not Directory.Exists(crtdir & "Archive") Then
            Directory.CreateDirectory(crtdir & "Archive")
        End If
        Using outfile As IO.StreamWriter = New IO.StreamWriter(path & "\" & filename)
            outfile.Write(content)
        End Using
        If nwrite Then
            Msg = type & " File has been saved as:"
            Msg = Msg & vbNewLine & vbNewLine & path & "\" & filename
            Main.CallMessage(1, 2, 2, "SaveFile", "")
        End If
        Return True
' Any error in the method jumps here; a reply code of 4 resumes at Chk and repeats the existence
' check and the write.
CheckNm:
        Msg = "Cannot save " & type & " File. Make sure, the file name does not contain illegal characters."
        Msg = Msg & vbNewLine & vbNewLine & "Retry?"
        Main.CallMessage(4, 12, 4, "SaveFile", "")
        If MsgCode = 4 Then Resume Chk
        Return False
    End Function
    ''' <summary>
    ''' Returns 1 when the user cancels, 2 after the delete call and 3 when no such file exists.
    ''' Because of On Error Resume Next, a failed delete still returns 2.
    ''' </summary>
    Public Function DeleteFile(ext As String, name As String) As Integer
        Dim filename, path As String
        filename = ""
        path = crtdir & "Archive"
        On Error Resume Next
        Dim Reply As Integer
        filename = name & "." & ext
        If File.Exists(path & "\" & filename) Then
            Msg = vbNewLine & name & "' will be deleted from" & vbNewLine & vbNewLine & path & vbNewLine & "Continue?"
            Main.CallMessage(1, 12, 6, "SaveFile", filename)
            If MsgCode = 3 Then Return 1

            My.Computer.FileSystem.DeleteFile(path & "\" & filename)
            DeleteFile = 2
        Else
            DeleteFile = 3
        End If
    End Function
    ''' <summary>
    ''' Mode 0 copies LstRoutine into Backup, and mode 1 rebuilds LstRoutine from Backup; any other
    ''' value does nothing.
    ''' </summary>
    Public Sub MakeBackup(Mode As Integer)
        Dim i, backuplines, clips, A As Integer
        On Error Resume Next
        Select Case Mode
            Case 0
                'Make new backup
                Backup.Clear()
                For i = 0 To Main.LstRoutine.Items.Count - 1
                    ' Each entry is rebuilt as a new ListItem with the same ID, tag and name, so
                    ' Backup and the list share no item objects.
                    Backup.Add(New ListItem(CType(Main.LstRoutine.Items(i), ListItem).ListItemID, CType(Main.LstRoutine.Items(i), ListItem).ListItemTag, CType(Main.LstRoutine.Items(i), ListItem).ListItemNme))
                Next
            Case 1
                ' Restore routine sheet from backup
                IsLoad = True
                Main.LstRoutine.Items.Clear()
                For i = 0 To Backup.Count - 1
                    Main.LstRoutine.Items.Add(New ListItem(Backup(i).ListItemID, Backup(i).ListItemTag, Backup(i).ListItemNme))
                Next
                IsLoad = False
        End Select
    End Sub
    ''' <summary>
    ''' Encrypting needs at least 22 digits in code and yields 26 characters: a shift letter, digits
    ''' from position shift onward, a three-digit checksum, then the first shift-1 digits.
    ''' Decrypting reverses this and returns the 22 digits, or an empty string when the length or
    ''' checksum is wrong.
    ''' </summary>
    Public Function EncryptCode(code As String, Encrypt As Boolean) As String
        Dim DecCode, NewCode As String
        Dim i, shift, charcode, checksum As Integer
        DecCode = ""
        NewCode = ""
        On Error Resume Next
        Select Case Encrypt
            Case False
                If Len(code) <> 26 Then
                    Return ""
                End If
                ' The first character holds the shift as Chr(shift + 105), so subtracting 105
                ' recovers a value from 1 to 9.
                shift = Asc(Mid(code, 1, 1)) - 105
                For i = 2 To 26
                    charcode = Asc(Mid(code, i, 1))
                    ' Codes below 39 are the random filler characters from 35 to 38 that
                    ' encryption puts in place of a zero digit.
                    If charcode < 39 Then
                        Mid(code, i, 1) = "0"
                    ElseIf Int(i / 2) * 2 = i Then
                        Mid(code, i, 1) = Val(charcode - 96 - shift)
                    Else
                        Mid(code, i, 1) = Val(123 - charcode - shift)
                    End If
                Next i
                ' The checksum starts at 25 - shift; for shift 3 it is characters 22 to 24, the
                ' body is characters 2 to 21 and the first two digits sit at 25 and 26.
                charcode = Mid(code, 26 - shift - 1, 3)
                code = Mid(code, 26 - shift + 2) & Mid(code, 2, 26 - shift - 3)
                For i = 1 To 22
                    checksum = checksum + CInt(Mid(code, i, 1))
                Next i
                If checksum <> charcode Then
                    NewCode = ""
                    Return NewCode
                End If
                NewCode = code
                Return NewCode
            Case True
                For i = 1 To 22
                    checksum = checksum + CInt(Mid(code, i, 1))
                Next i
                Randomize()
                ' Int(9 * Rnd() + 1) gives a shift from 1 to 9.
                shift = Int((9 * Rnd()) + 1)
                code = shift & Mid(code, shift) & Format(checksum, "000") & Mid(code, 1, shift - 1)
                Mid(code, 1, 1) = Chr(shift + 105)
                For i = 2 To 26
                    charcode = Mid(code, i, 1)
                    If charcode = 0 Then
                        Randomize()
                        Mid(code, i, 1) = Chr(Int((4 * Rnd()) + 1) + 34)
                    Else
                        If Int(i / 2) * 2 = i Then
                            ' Even positions use digit + 96 + shift and odd positions use 123 -
                            ' digit - shift; for shift 3 and digit 5 this gives Chr(104) and
                            ' Chr(115), which the decrypt branch maps back to 5.
                            Mid(code, i, 1) = Chr(charcode + 96 + shift)
                        Else
                            Mid(code, i, 1) = Chr(123 - charcode - shift)
                        End If
                    End If
                Next i
                NewCode = code
        End Select
        Return NewCode
    End Function
    ''' <summary>
    ''' Finds the environment entry whose text starts with PROCESSOR and has IDENT at characters 11
    ''' to 15, and sums the character codes of the whole entry; without such an entry among the
    ''' first 32 it returns 9998.
    ''' </summary>
    Public Function GetMCode() As Integer
        Dim i, A, CValue As Integer
        For i = 1 To 32
            On Error GoTo NextProc
            If Environ(i) <> "" And UCase(Mid(Environ(i), 1, 9)) Like "PROCESSOR" Then
                If UCase(Mid(Environ(i), 11, 5)) Like "IDENT" Then
                    For A = 1 To Len(Environ(i))
                        CValue = CValue + Asc(Mid(Environ(i), A, 1))
                    Next A
                    ' A sum above 9997 is reduced by 9000 only once; for example 10500 becomes
                    ' 1500.
                    If CValue > 9997 Then CValue = CValue - 9000
                    Return CValue
                End If
            End If
NextProc:
        Next i
        Return 9998
    End Function
    ''' <summary>
    ''' The letter chosen at random picks a Seq string, and the i-th character of Seq gives the
    ''' output position of the i-th digit of OrgCode. The result is that letter followed by the
    ''' eight digits in their new order.
    ''' </summary>
    Public Function NewACode(MCode As Integer, RndCode As Integer) As String
        Dim OrgCode, NewCode, Cod(8), Seq, CodeStr As String
        Dim i As Integer
        OrgCode = ""
        NewCode = ""
        Seq = ""
        CodeStr = ""
        On Error Resume Next
        ' With RndCode 42 and MCode 1500, OrgCode is "00421500".
        OrgCode = Format(RndCode, "0000") & Format(MCode, "0000")
        NewCode = Chr(CInt((26 * Rnd()) + 64))
        Select Case NewCode
            Case "X"
                NewCode = "C"
            Case "O"
                NewCode = "L"
            Case "I"
                NewCode = "R"
        End Select
        Select Case NewCode
            Case "A"
                Seq = "81423567"
            Case "B"
                Seq = "81432567"
            Case "C"
                Seq = "81423657"
            Case "D"
                Seq = "81432657"
            Case "E"
                Seq = "81456237"
            Case "F"
                Seq = "81465237"
            Case "G"
                Seq = "81456327"
            Case "H"
                Seq = "81465327"
            Case "I"
                Seq = "84123567"
            Case "J"
                Seq = "84132567"
            Case "K"
                Seq = "84123657"
            Case "L"
                Seq = "84132657"
            Case "M"
                Seq = "84156237"
            Case "N"
                Seq = "74165238"
            Case "O"
                Seq = "74156328"
            Case "P"
                Seq = "74165328"
            Case "Q"
                Seq = "72513468"
            Case "R"
                Seq = "72531468"
            Case "S"
                Seq = "72513648"
            Case "T"
                Seq = "72531648"
            Case "U"
                Seq = "72546138"
            Case "V"
                Seq = "72564138"
            Case "W"
                Seq = "72546318"
            Case "X"
                Seq = "72564318"
            Case "Y"
                Seq = "75213468"
            Case "Z"
                Seq = "75231468"
        End Select
        For i = 1 To 8
            ' Cod(0) is never filled, so only slots 1 to 8 are joined below; a Seq starting with
            ' "2" would put OrgCode's first digit second.
            Cod(Mid(Seq, i, 1)) = Mid(OrgCode, i, 1)
        Next i
        For i = 1 To 8
            CodeStr = CodeStr + Cod(i)
        Next i
        CodeStr = NewCode + CodeStr
        Return CodeStr
    End Function
    Public Function CheckDates(sdate As Date, edate As Date, ldate As Date) As String
        Dim ReturnStr, TimeStr As String
        Dim datecheck As Date
        ReturnStr = ""
        TimeStr = ""
        On Error GoTo ErrEnd
        If Today < sdate Or Today > edate Or Today < ldate Then ReturnStr = "D"
        On Error Resume Next
        ' The first three characters of the application's base directory give its drive root, for
        ' example "C:\", under which the Windows folders are checked.
        TimeStr = Mid(System.AppDomain.CurrentDomain.BaseDirectory, 1, 3)
        datecheck = LastDate.GetLastDate(TimeStr & "Windows\System32")
        If datecheck > Now Then ReturnStr = ReturnStr & "S"
        datecheck = LastDate.GetLastDate(TimeStr & "Windows\Temp")
        If datecheck > Now Then ReturnStr = ReturnStr & "T"
        datecheck = LastDate.GetLastDate(TimeStr & "Windows\Inf")
        If datecheck > Now Then ReturnStr = ReturnStr & "I"
        datecheck = LastDate.GetLastDate(TimeStr & "Windows\Prefetch\ReadyBoot")
        If datecheck > Now Then ReturnStr = ReturnStr & "P"
        Return ReturnStr
ErrEnd:
        Return "E"
    End Function
    ''' <summary>
    ''' Reads the key as five groups of three characters, each character being its 1-to-23 position
    ''' from CharacterCode. Each group becomes four digits, (c1 - 3) * 484 + (23 - c2) * 22 + (c3 -
    ''' 1), and the groups are joined into 20.
    ''' </summary>
    Public Function DecodeKey(key As String) As String
        Dim BaseCode, Indicator As String
        Dim A, part1, part2, part3, part4 As Integer
        Dim ch1, ch2, txt As String
        Dim k1 As Integer
        BaseCode = ""
        Indicator = ""
        A = 0
        ch1 = ""
        ch2 = ""
        txt = ""
        On Error Resume Next
        BaseCode = ""
        For k1 = 1 To 13 Step 3
            part1 = CharacterCode(0, Mid(key, k1, 1))
            part1 = part1 - 3
            part4 = part1 * 484
            part2 = CharacterCode(0, Mid(key, k1 + 1, 1))
            part2 = 23 - part2
            part4 = part4 + (part2 * 22)
            part3 = CInt(CharacterCode(0, Mid(key, k1 + 2, 1))) - 1
            part4 = part4 + part3
            BaseCode = BaseCode + Format(part4, "0000")
        Next k1
        ' The last two digits must equal the last two digits of the sum of the first 18; for a sum
        ' of 87, "087" gives "87".
        Indicator = Mid(BaseCode, 19, 2)
        BaseCode = Mid(BaseCode, 1, 18)
        part4 = 0
        For k1 = 1 To 18
            part4 = part4 + CInt(Mid(BaseCode, k1, 1))
        Next k1
        If Mid(Format(part4, "000"), 2, 2) <> Indicator Then
            Msg = "Invalid activation key. Please check entry in INFO panel"
            Main.CallMessage(3, 2, 2, "Invalid Character", "")
            Return ""
        End If
        BaseCode = Mid(BaseCode, 1, 4) + Mid(BaseCode, 5, 4) + Mid(BaseCode, 9, 4) + Mid(BaseCode, 13, 4) + Mid(BaseCode, 17, 2)
        Return BaseCode
    End Function
    ''' <summary>
    ''' An empty chr returns the character at position ind in CharSeq; any other chr returns its
    ''' 1-based position as a string, or shows the invalid-key message and returns an empty string
    ''' when not found.
    ''' </summary>
    Public Function CharacterCode(ind As Integer, chr As String) As String
        Dim CharSeq As String
        Dim k2 As Integer
        On Error Resume Next
        CharSeq = "JAHBFCEDSKRLQMPNYTXUWVZ"
        Select Case chr
            Case ""
                Return Mid(CharSeq, ind, 1)
            Case Else
                For k2 = 1 To 23
                    If Mid(CharSeq, k2, 1) = chr Then Return k2
                Next k2
        End Select
        Msg = "Invalid activation key. Please check entry in INFO panel"
        Main.CallMessage(3, 2, 2, "Invalid Character", "")
        Return ""
    End Function
    Public Sub TestItem(txt As String)
        On Error Resume Next
        ' An empty txt clears the clipboard; with an empty TestMsg nothing is collected or copied.
        ' "RRR" resets the collected text, "CCC" copies it, and anything else is appended as a line.
        If txt = "" Or TestMsg = "" Then
            If txt = "" Then Clipboard.Clear()
            Return
        End If
        Select Case txt
            Case "RRR"
                TestMsg = ""
            Case "CCC"
                ' "CCC" copies the text without clearing it, so later lines keep being added to
                ' the same text.
                Clipboard.SetText(TestMsg)
            Case Else
                TestMsg = TestMsg + txt + vbNewLine
        End Select
    End Sub
    ''' <summary>
    ''' Clears RollCode and resets ExFrames rows 0 to 272, columns 0 to 12: slots 0 and 1 become 0
    ''' and slot 2 becomes -1.
    ''' </summary>
    Public Sub ExClear()
        On Error Resume Next
        Dim A, B As Integer
        RollCode = ""
        For B = 0 To 272
            For A = 0 To 12
                ExFrames(B, A, 0) = 0
                ExFrames(B, A, 1) = 0
                ExFrames(B, A, 2) = -1
            Next A
        Next B
    End Sub
    ''' <summary>
    ''' Resets the nine rows from p to p + 8, columns 0 to 8, of FlowFrames in the same way; p = 9
    ''' clears rows 9 to 17.
    ''' </summary>
    Public Sub FlowClear(p As Integer)
        On Error Resume Next
        Dim A, B As Integer
        For B = p To p + 8
            For A = 0 To 8
                FlowFrames(B, A, 0) = 0
                FlowFrames(B, A, 1) = 0
                FlowFrames(B, A, 2) = -1
            Next A
        Next B
    End Sub
End Module
