Imports System.Data.OleDb

Partial Module MainModule

#Region "Database Handling"
    ''' <summary>
    ''' Returns the number of errors resumed past (Cdx), -1 if the source could not be opened, or 0
    ''' if the user cancels. In Test mode it returns the count of importable rows without touching
    ''' the current database. The summary message appears only when the file was chosen
    ''' interactively (Imp).
    ''' </summary>
    Public Function CallsImport(ByVal conold As String, ByVal Test As Boolean) As Integer
        ' Import the custom calls (CGroup = 8) and their moves from a Custom Call file into the current database
        Dim oda, odb, odbm As OleDb.OleDbDataAdapter
        Dim ds0, dsa, dsb As DataSet
        Dim dr As DataRow
        Dim TransferSQL As String
        Dim NumAdded As Integer
        Dim ocb As OleDb.OleDbCommandBuilder
        Dim ImpFile As String
        Dim Imp As Boolean
        Dim Cdx, dcx As Integer
        Dim Its As Integer
        Dim Chg As Boolean
        Dim MaxCallID As Integer
        Dim CurShort, ImpShort, CurVoice, ImpLong, ImpVoice As String
        Dim CurLong As String
        Dim ImpCallID As Integer
        Dim ImpFormID As Integer
        Dim Rjx As Integer
        Dim ocbm As OleDb.OleDbCommandBuilder
        Dim conimp As OleDbConnection
        Dim odam As OleDb.OleDbDataAdapter
        Dim dsam As DataSet
        Dim Errors As Integer
        Dim C As Integer
        Dim Found As Boolean

        ImpShort = ""
        ImpLong = ""
        ImpVoice = ""
        CurShort = ""
        CurLong = ""
        CurVoice = ""
        Imp = False
        ImpFile = ""

        dsb = New DataSet
        dsa = New DataSet
        ds0 = New DataSet
        dsam = New DataSet
        TransferSQL = ""
        ' While Cdx is -1, that is before the source opens, any error aborts with -1. After that,
        ' each error increments Cdx and execution resumes.
        On Error GoTo gotall

tryagain:
        ' With no connection string, the user picks a file. The path must contain "Custom Calls"
        ' and end in ".ccf"; otherwise the user can retry (back through tryagain) or cancel.
        If conold = "" Then
            Msg = "Please select a Dorbevio Custom Call file (.ccf) in the next window."
            Main.CallMessage(1, 3, 2, "Import Custom Calls", "")
            If MsgCode = 1 Then
                Return 0
            End If

            ImpFile = OpenFile("ccf", "Custom Call")

            If ImpFile = "" Then
                Msg = "Nothing selected -Retry?"
                Main.CallMessage(2, 12, 4, "Import Custom Calls", "")
                If MsgCode = 3 Then
                    Return 0
                End If
            Else
                ' Comparing the 12-character Mid slice at every position is a substring search
                ' over the whole path.
                For C = 1 To Len(ImpFile)
                    If Mid(ImpFile, C, 12) = "Custom Calls" Then
                        If Right(ImpFile, 4) = ".ccf" Then
                            Imp = True
                            Exit For
                        End If
                    End If
                Next C
                If Not Imp Then
                    Msg = "This is not a Dorbevio Custom Call File."
                    Msg &= vbCrLf & vbCrLf & "Retry?"
                    Main.CallMessage(2, 12, 4, "Import Custom Calls", "")
                    If MsgCode = 3 Then
                        Return 0
                    End If
                Else
                    conold = "PROVIDER=Microsoft.Jet.OLEDB.4.0;" & "Data Source = " & ImpFile &
                    ";Persist Security Info=True;Jet OLEDB:Database Password=" & DataPwd
                End If
            End If
            If Not Imp Then
                GoTo tryagain
            End If
        End If

        conimp = New OleDbConnection
        conimp.ConnectionString = conold
        Cdx = -1
        conimp.Open()
        Cdx = 0

        ' Only group-8 rows with VAR above -1 are imported, and Test mode returns their count.
        TransferSQL = "SELECT * FROM Calls WHERE CGroup = 8 AND VAR > -1 ORDER BY CallID ASC;"
        odb = New OleDb.OleDbDataAdapter(TransferSQL, conold)
        dsb = New DataSet
        odb.Fill(dsb, "CustomCalls")

        Its = dsb.Tables("CustomCalls").Rows.Count

        If Test Then
            conimp.Close()
            Return Its
        End If

        'Open Current DB
        TransferSQL = "SELECT * FROM Calls ORDER BY CallID ASC;"
        oda = New OleDb.OleDbDataAdapter(TransferSQL, Connection)
        dsa = New DataSet
        oda.Fill(dsa, "CustomCalls")
        ocb = New OleDb.OleDbCommandBuilder(oda)
        ocb.QuotePrefix = "["
        ocb.QuoteSuffix = "]"

        ' Moves for CallIDs 701–899 are loaded so that rows for newly assigned IDs can be appended
        ' and saved with odam.
        TransferSQL = "SELECT * FROM Moves WHERE CallID > 700 AND CallID < 900 ORDER BY MvID ASC;"
        odam = New OleDb.OleDbDataAdapter(TransferSQL, Connection)
        dsam = New DataSet
        odam.Fill(dsam, "Moves")
        ocbm = New OleDb.OleDbCommandBuilder(odam)
        ocbm.QuotePrefix = "["
        ocbm.QuoteSuffix = "]"

        For C = 0 To dsb.Tables("CustomCalls").Rows().Count - 1
            ImpCallID = dsb.Tables("CustomCalls").Rows(C).Item(0)
            ImpShort = dsb.Tables("CustomCalls").Rows(C).Item(3).ToString
            ImpLong = dsb.Tables("CustomCalls").Rows(C).Item(4).ToString
            ImpVoice = dsb.Tables("CustomCalls").Rows(C).Item(15).ToString

            Chg = False

            ' Names are compared case-insensitively, ignoring one leading "%". When short, long
            ' and voice names all match, the call is rejected and counted in Errors. Any single
            ' match prefixes that name with "%" and increments dcx; for example, imported "Spin"
            ' against existing "%SPIN" becomes "%Spin".
            For Rjx = 0 To dsa.Tables("CustomCalls").Rows.Count - 1
                CurShort = UCase(dsa.Tables("CustomCalls").Rows(Rjx).Item(3).ToString)
                If Mid(CurShort, 1, 1) = "%" Then CurShort = Mid(CurShort, 2)
                CurLong = UCase(dsa.Tables("CustomCalls").Rows(Rjx).Item(4).ToString)
                If Mid(CurLong, 1, 1) = "%" Then CurLong = Mid(CurLong, 2)
                CurVoice = UCase(dsa.Tables("CustomCalls").Rows(Rjx).Item(15).ToString)
                If Mid(CurVoice, 1, 1) = "%" Then CurVoice = Mid(CurVoice, 2)

                If CurShort = UCase(ImpShort) And CurLong = UCase(ImpLong) And CurVoice = UCase(ImpVoice) Then
                    Errors += 1
                    GoTo reject
                End If
                If CurShort = UCase(ImpShort) And Not Mid(ImpShort, 1, 1) = "%" Then
                    ImpShort = "%" & ImpShort
                    Chg = True
                    dcx += 1
                End If
                If CurLong = UCase(ImpLong) And Not Mid(ImpLong, 1, 1) = "%" Then
                    ImpLong = "%" & ImpLong
                    Chg = True
                    dcx += 1
                End If
                If CurVoice = UCase(ImpVoice) And Not Mid(ImpVoice, 1, 1) = "%" Then
                    ImpVoice = "%" & ImpVoice
                    Chg = True
                    dcx += 1
                End If
            Next Rjx

            'Find unused CallID from 701
            MaxCallID = 701
            ' Passes repeat until one finds no group-8 row with the candidate ID. With 701, 702
            ' and 704 taken, the result is 703. Rows added earlier stay in dsa, so later imports
            ' skip them.
            Do
                Found = False
                For Rjx = 0 To dsa.Tables("CustomCalls").Rows.Count - 1
                    If CInt(dsa.Tables("CustomCalls").Rows(Rjx).Item(1)) = 8 Then
                        If MaxCallID = CInt(dsa.Tables("CustomCalls").Rows(Rjx).Item(0)) Then
                            MaxCallID = MaxCallID + 1
                            Found = True
                        End If
                    End If
                Next Rjx
            Loop While Found

            ' Reaching 900 stops the loop. Calls added so far are still saved by the updates
            ' below.
            If MaxCallID > 899 Then
                Msg = "Reached maximum number of 199 Custom Calls. Only " & NumAdded & " of " & Its & " calls could be added."
                Main.CallMessage(1, 2, 2, "Import Custom Calls", "")

                Exit For
            Else
                NumAdded += 1
            End If

            ' Columns 1–29 are copied from the source row, column 0 gets the new ID, and renamed
            ' names replace columns 3, 4 and 15.
            dr = dsa.Tables("CustomCalls").NewRow
            dr.Item(0) = MaxCallID
            For Rjx = 1 To 29 ' Skip Item(0)
                dr.Item(Rjx) = dsb.Tables("CustomCalls").Rows(C).Item(Rjx)
            Next Rjx
            If Chg Then
                dr.Item(3) = ImpShort
                dr.Item(4) = ImpLong
                dr.Item(15) = ImpVoice
            End If

            dsa.Tables("CustomCalls").Rows.Add(dr)

            ' Moves are fetched by the original CallID. MvID becomes newID*1000 + form ID, so call
            ' 703 with form 12 gives 703012. Columns 4 and 5 are reset.
            TransferSQL = "SELECT * FROM Moves WHERE CallID = " & ImpCallID & " ORDER BY MvID ASC;"
            odbm = New OleDb.OleDbDataAdapter(TransferSQL, conimp)
            ds0 = New DataSet
            odbm.Fill(ds0, "Moves")

            For Rjx = 0 To ds0.Tables("Moves").Rows.Count - 1
                ImpFormID = ds0.Tables("Moves").Rows(Rjx).Item(2)
                dr = dsam.Tables("Moves").NewRow
                dr.Item(0) = MaxCallID * 1000 + ImpFormID
                dr.Item(1) = MaxCallID
                dr.Item(2) = ImpFormID
                dr.Item(3) = ds0.Tables("Moves").Rows(Rjx).Item(3).ToString
                dr.Item(4) = ""
                dr.Item(5) = False
                dsam.Tables("Moves").Rows.Add(dr)
            Next Rjx
reject:
        Next C

        If dcx > 0 Then
            Msg = dcx & " duplicate Custom Call names have been found. They have been prefixed with '%'."
            Msg &= vbCrLf & vbCrLf & "You will need to clean up these names in Call Editor!"
            Main.CallMessage(1, 2, 2, "Import Custom Calls", "")
        End If

        ' Nothing reaches the database until both updates run after the loop. LoadCallArray then
        ' refreshes the in-memory calls.
        oda.Update(dsa, "CustomCalls")
        odam.Update(dsam, "Moves")
        Main.LoadCallArray()

        If Imp Then
            Msg = NumAdded & " Custom Calls have been imported."
            If Cdx > 0 Then Msg &= vbCrLf & vbCrLf & Cdx & " errors occurred; some Custom Calls may not have been saved."
            If Errors > 0 Then
                Msg &= vbCrLf & vbCrLf & Errors & " Custom Calls have been rejected because they appear to be duplicates of existing calls."
            End If
            Main.CallMessage(1, 2, 2, "Import Custom Calls", "")
        End If

        conimp.Close()
        Return Cdx

' Cdx doubles as the open flag and the error counter, which is why the same value is returned on
' success.
gotall:
        If Cdx = -1 Then
            Msg = "Could not open or find Custom Calls to transfer."
            Main.CallMessage(3, 2, 2, "Import Custom Calls", "")
            CallsImport = -1
            Exit Function
        Else
            Cdx += 1
            Resume Next
        End If

    End Function

#End Region 'Database

End Module
