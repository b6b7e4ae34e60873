' Decides at startup which database file the program runs on, and keeps the numbered backups of
' the executable, the database and a text file in step with each new installation. DatConnect
' reads a version number and a version date from the Options table of the installed Callbase2.dat
' and of the installation backup Callbase2InstBack.dat. It then keeps, swaps or upgrades the
' database, or hands over to the Restore program; CheckVersions compares a database version with
' the program's Version. GetUpdate reads a release date from a web page and can call DataBackup,
' which copies the database into the Archive folder. All three talk to the user through the shared
' Msg and MsgCode fields that Main.CallMessage fills, and DatConnect logs each step into TestMsg
' with TestItem.
Imports System.IO
Imports System.Data.OleDb
Imports System.Net

Partial Friend Module MainModule

    ''' <summary>
    ''' Flow is done with labels: go1 reads both databases, t1 reopens the installed one, upx/p1
    ''' upgrades, p2 rotates the backups and cleans up, and p3 ends in the Restore program. Error1
    ''' records the current step so the handler at ext can tell a failed Open apart from a later
    ''' failure.
    ''' </summary>
    Public Sub DatConnect()
        'Connects to the database Callbase2.dat, which is used by all modules
        'Calls to Main.CallMessage generate MsgCode which can be tested on return

        'Tasks: A) Check whether the exe program version has changed - if it has, rotate the backups
        '       B) Check whether the installation backup database 'Callbase2InstBack.dat' can be opened and read its version
        '       C) Check whether the database 'Callbase2.dat' in the Dorbevio2 folder can be opened and read its version
        '       D) Depending on the result, continue, upgrade, revert or start the Restore program

        Dim bDBaseEx As Boolean 'flag that the backups must be rotated
        Dim bNewDBase As Boolean 'flag that the database 'Callbase2.dat' could be opened
        Dim bDBase As Boolean 'flag that the installation backup database could be opened
        Dim bShowHelp As Boolean 'flag that Help is shown at the end


        Dim sSql As String
        Dim sFilename As String

        Dim connection1 As New OleDbConnection
        Dim dataadapter1 As OleDbDataAdapter
        Dim dataset1 As DataSet
        Dim sConnect As String
        Dim tx As String
        Dim p As Integer
        Dim VerDate1 As Date
        Dim Error1 As Integer
        Dim VerDate2 As Date
        Dim Version1 As Integer
        Dim Version2 As Integer
        Dim BaseVerDate As Date
        Dim sOld As String
        Dim sNew As String
        Dim VerString As String

        Dim dataadapter2 As OleDbDataAdapter
        Dim dataset2 As DataSet

        Dim sOldConnect As String
        Dim sNewConnect As String
        Dim sError As Integer


        bDBaseEx = False
        bNewDBase = False
        Version1 = 0
        Version2 = 0
        tx = ""
        BaseVerDate = CDate("01/01/2017")
        dataset1 = New DataSet
        dataadapter1 = New OleDbDataAdapter

        dataset2 = New DataSet
        dataadapter2 = New OleDbDataAdapter

        sSql = ""

        VerDate1 = CDate("01/01/2017")

        ' The handler at ext always ends with Resume Next, so execution goes on after the failing
        ' line. For steps 1 and 2 it sets MsgCode to 999, which is how the tests right after each
        ' Open detect a database that cannot be opened.
        On Error GoTo ext
        TestMsg = "Startup" + vbCrLf

' The code comes back here after the installation backup has been renamed in the mixup branch, so
' every flag and version is reset before both databases are read again.
go1:    'test version and ensure database backup of previous version exists
        bDBaseEx = False
        bDBase = False
        bNewDBase = False
        sOld = ""
        sNew = ""
        Version2 = 0
        Version1 = 0

        Error1 = 1
        ' An installation backup of the executable marks a new installation. Dates are cut to
        ' their day by formatting and converting back. Rotation is flagged only when that file is
        ' older than VerDate and Backup1.exe is missing or has another day; for example, backup
        ' day 03/10 with Backup1 day 02/01 sets bDBaseEx.
        If My.Computer.FileSystem.FileExists((crtdir & "Dorbevio2InstBack.exe")) = True Then
            TestItem("new installation")
            Dim s As System.IO.FileInfo
            Dim d As Date
            Dim v As Date
            s = My.Computer.FileSystem.GetFileInfo(crtdir & "Dorbevio2InstBack.exe")
            d = s.LastWriteTime
            'test whether installation backup has been made, otherwise copy from current Dorbevio2.Exe
            If CDate(Format(d, "MM/dd/yyyy")) < CDate(VerDate) Then
                'new installation backup not made --> compare to older version

                If My.Computer.FileSystem.FileExists((crtdir & "Dorbevio2Backup1.exe")) = True Then

                    s = My.Computer.FileSystem.GetFileInfo(crtdir & "Dorbevio2Backup1.exe")
                    v = s.LastWriteTime
                    'test date of previous version with date of new executable

                    If CDate(Format(d, "MM/dd/yyyy")) <> CDate(Format(v, "MM/dd/yyyy")) Then
                        'dates of old version and new exe differ
                        bDBaseEx = True

                    End If 'changed installation

                Else
                    'no back up of the earlier version exists
                    bDBaseEx = True
                End If 'version backup exists


            End If 'Dorbevio2InstBack.exe is older than Dorbevio.exe

            If bDBaseEx = True Then TestItem("Backup " + Format(d, "MM/dd/yyyy") + " " + Format(v, "MM/dd/yyyy"))

        End If 'new installation

        'check whether old database in place
        sSql = "SELECT OptID, Text, Value from Options WHERE OptID=3 or OptID=14 or OptID=15 or OptID=17 or OptID=18 or OptID=20 ORDER BY OptID ASC;"
        sOld = crtdir & "Callbase2InstBack.dat"
        sOldConnect = "Callbase2InstBack.dat"
        TestItem("old = " + sOld)
        If My.Computer.FileSystem.FileExists(crtdir + sOldConnect) = True Then

            TestItem("old database found")
            'connect with old database
            sConnect = "PROVIDER=Microsoft.Jet.OLEDB.4.0;Mode=Read;Data Source = " & sOld & ";Persist Security Info=True;Jet OLEDB:Database Password=" + DataPwd

            connection1.ConnectionString = sConnect
            ' MsgCode is cleared first so that a 999 can only come from ext failing this Open
            ' under Error1 = 1. On that path Version1 stays 0.
            MsgCode = 0 'initialize
            connection1.Open()
            If MsgCode = 999 Then
                bDBase = False
                TestItem("old base not found")
                GoTo t1
            End If
            bDBase = True
            dataadapter1 = New OleDbDataAdapter(sSql, connection1)
            dataadapter1.Fill(dataset1, "OldOptions")

            ' An empty Text falls back to 01/01/2017, so a missing date in the installation backup
            ' counts as the oldest possible.
            Version1 = CInt(dataset1.Tables("OldOptions").Rows(0)(2))
            sOldConnect = dataset1.Tables("OldOptions").Rows(5)(1).ToString
            If Not IsNothing(dataset1.Tables("OldOptions").Rows(0)(1).ToString) And dataset1.Tables("OldOptions").Rows(0)(1).ToString <> "" Then
                VerDate1 = CDate(dataset1.Tables("OldOptions").Rows(0)(1).ToString)
            Else
                VerDate1 = CDate("01/01/2017")
            End If
            TestItem("old date = " + CStr(VerDate1))


        End If

        'is new database in Dorbevio folder
t1:     Error1 = 2
        MsgCode = 0
        Connection.Open()
        If MsgCode = 999 Then
            bNewDBase = False
            TestItem("new base not found")
        Else

            'connect with new database unless it is already open
            bNewDBase = True
            dataadapter2 = New OleDbDataAdapter(sSql, Connection)
            dataadapter2.Fill(dataset2, "NewOptions")

            Version2 = CInt(dataset2.Tables("NewOptions").Rows(0)(2))
            sNewConnect = dataset2.Tables("NewOptions").Rows(5)(1).ToString
            If Not IsNothing(dataset2.Tables("NewOptions").Rows(0)(1).ToString) And dataset2.Tables("NewOptions").Rows(0)(1).ToString <> "" Then
                VerDate2 = CDate(dataset2.Tables("NewOptions").Rows(0)(1).ToString)
            Else
                ' An empty date here becomes 12/31/2050. That makes VerDate2 <= VerDate1 false
                ' further down, so an undated installed database always takes the upgrade path.
                VerDate2 = CDate("12/31/2050")
            End If
            TestItem("new date = " + CStr(VerDate2))
        End If

        Error1 = 3

        ' The two flags give four cases: neither file opened, which logs and ends the program;
        ' only the installed file, a normal start; only the backup, a mixup; and both, a new
        ' installation that is checked for an upgrade.
        If bDBase = False And bNewDBase = False Then
            Msg = "'Callbase2.dat' not found or not accessible in " + crtdir + "."
            Msg += vbCrLf + vbCrLf + "Run Dorbevio.exe as Administrator and ensure it is not blocked by Antivirus."

            Call Main.CallMessage(3, 2, 2, "DatConnect", "")
            TestItem("old and new database not found")
            Call BaseFile.ChangeBaseFile(TestMsg)
            End

        ElseIf bDBase = False And bNewDBase = True Then

            'bring up the database settings from the new database
            bDBaseEx = False
            ' Clearing TestMsg keeps the final ChangeBaseFile call from writing the log on a
            ' normal start.
            TestMsg = ""

            GoTo p2


        ElseIf bDBase = True And bNewDBase = False Then
            'bring up the database settings from the old database
            Error1 = 5
            connection1.Close()
            Connection.Close()
            ' The connections are closed first so the backup file can be renamed. MsgCode 4
            ' accepts the revert, and the backup is renamed only if its Version1 matches the
            ' program's Version; any other answer goes to the Restore program.
            Msg = "There is a mixup in the Dorbevio installation folder C:\Dorbevio2. "
            Msg += vbCrLf + vbCrLf + "Do you want to revert to the last working configuration?"
            Call Main.CallMessage(4, 12, 4, "DatConnect", "")
            If MsgCode = 4 Then
                If CheckVersions(Version1, Version) = False Then
                    TestItem("mixup - restore initiated")
                    GoTo p3
                End If
                My.Computer.FileSystem.RenameFile(sOld, "Callbase2.dat")
                BaseName = "Callbase2.dat"
                bDBase = False
                TestItem("mixup - rename prompted")
                GoTo go1
            Else
                TestItem("mixup - user ended")
                GoTo p3
            End If


        ElseIf bDBase = True And bNewDBase = True Then
            Error1 = 6
            'database present under standard and old name
            connection1.Close()
            'either upgrade or downgrade
            VerString = ""


            ' Only the installed database's version is tested against the program. A mismatch
            ' shows CheckVersions' message and goes to the Restore program.
            If CheckVersions(Version2, Version) = False Then
                'will not upgrade because the exe and db are not compatible
                TestItem("version conflict - restore initiated")
                GoTo p3
            End If
            TestItem("upgrade initiated")

            ' Same version number and an installed date not newer than the backup's, for example
            ' both 205 with dates 03/01 and 03/05, means the installation backup is kept. Any
            ' other combination upgrades at upx.
            If Version2 = Version1 And VerDate2 <= VerDate1 Then

                'The new exe is compatible with the old database

                VerString = Int(Version / 100) & "." & Version - (Int(Version / 100) * 100)
                Msg = "Using Dorbevio2.exe Version " + VerString + " " + VerDate + " with your database."

                Call Main.CallMessage(1, 2, 2, "DatConnect", "")
                TestItem("using new exe with old database")
                bShowHelp = True

                ' The shared Connection must be closed before Callbase2.dat can be deleted and the
                ' backup renamed in its place. With no rotation pending the code jumps back to t1
                ' to reopen the swapped file; otherwise it goes straight to p2.
                Connection.Close()
                My.Computer.FileSystem.DeleteFile(crtdir & "Callbase2.dat")
                My.Computer.FileSystem.RenameFile(crtdir & "Callbase2InstBack.dat", "Callbase2.dat")
                BaseName = "Callbase2.dat"

                bDBase = False

                If bDBaseEx = False Then

                    GoTo t1
                Else
                    GoTo p2

                End If

            Else
                GoTo upx
            End If

        End If
        GoTo p2

upx:    'New database version is not compatible with new exe.
' Rotation is also forced when Backup1.dat's OptID 3 version or date differs from the installation
' backup's. If Backup1.dat is missing or cannot be opened, bDBaseEx keeps its earlier value.
p1:     If My.Computer.FileSystem.FileExists((crtdir + "Callbase2Backup1.dat")) = True Then

            sConnect = "PROVIDER=Microsoft.Jet.OLEDB.4.0;Mode=Read;Data Source = " + crtdir + "Callbase2Backup1.dat;Persist Security Info=True;Jet OLEDB:Database Password=" + DataPwd
            Dim conOld As New OleDbConnection
            conOld.ConnectionString = sConnect
            Error1 = 2
            MsgCode = 0
            conOld.Open()
            Error1 = 6
            If MsgCode <> 999 Then

                Dim dssOld As New DataSet
                sSql = "SELECT OptID, Text, Value from Options WHERE OptID=3;"
                Dim dapOld As OleDbDataAdapter


                dapOld = New OleDbDataAdapter(sSql, conOld)


                dapOld.Fill(dssOld, "BackOptions")


                If Not IsNothing(dssOld.Tables("BackOptions").Rows(0)(1).ToString) And dssOld.Tables("BackOptions").Rows(0)(1).ToString <> "" Then
                    BaseVerDate = CDate(dssOld.Tables("BackOptions").Rows(0)(1).ToString)
                Else
                    BaseVerDate = CDate("01/01/2017")
                End If

                If Version1 <> CInt(dssOld.Tables("BackOptions").Rows(0)(2)) Or VerDate1 <> BaseVerDate Then
                    ' the version flag for the previous backup database is not compatible with the new

                    bDBaseEx = True
                End If

            End If
            conOld.Close()

        End If

        TestItem("database upgrade")
        ' For example, Version 205 gives Int(2.05) = 2 and 205 - 200 = 5, so "2.5"; Version 210
        ' gives "2.10".
        VerString = Int(Version / 100) & "." & Version - (Int(Version / 100) * 100)
        Msg = "New database Version " + VerString + " " + VerDate + " has been installed."
        Msg += vbCrLf + vbCrLf + "See HELP for what is new."


        Call Main.CallMessage(1, 2, 2, "DatConnect", "")

        bShowHelp = True
        ' The result is read as -1 for a failed transfer, above 0 for a count of non-critical
        ' errors, and 0 for success. Any nonzero value that the user does not accept with MsgCode
        ' 4, including other negative values, leads to the Restore program.
        sError = GetCustomerData(sOld, False)

        If sError <> 0 Then
            'error in transferring customer data
            Select Case sError

                Case -1
                    TestItem(CStr(sError) + " error(s) customer data failed")
                    Msg = "Could not upgrade to new version. The previous installation will be restored."
                    Call Main.CallMessage(4, 2, 2, "DatConnect", "")

                Case Is > 0
                    TestItem(CStr(sError) + " non-critical error(s)")

                    Msg = "Update completed with " + CStr(sError) + " non-critical errors. Customized data may not have been completely transferred."
                    Msg += vbCrLf + vbCrLf + "Proceed anyway?"
                    Call Main.CallMessage(3, 12, 3, "DatConnect", "")

                    If MsgCode = 4 Then
                        sError = 0
                    End If

            End Select

            If sError <> 0 Then
                TestItem("errors not accepted - restore initiated")
                GoTo p3
            End If

        Else
            Msg = "UPGRADE COMPLETED."


            Call Main.CallMessage(1, 2, 2, "DatConnect", "")
            bShowHelp = True

        End If

' Files are matched only by the last 11 characters of the path, whatever the prefix. Backup4 files
' are deleted first, then numbers 3, 2 and 1 are each moved up by one. The descending order means
' a rename never targets a name that is still taken; for example, Callbase2Backup2.dat gives
' "Backup2.dat" and extension "dat", so it becomes Callbase2Backup3.dat.
p2:     If bDBaseEx = True Then
            Error1 = 7
            'the version flags for backup database and end program are not the same.
            'deleting the oldest backups and renumbering the others
            For Each sFile As String In My.Computer.FileSystem.GetFiles((crtdir), FileIO.SearchOption.SearchTopLevelOnly)
                sFilename = Right(sFile, 11)
                If Mid(sFilename, 1, 7) = "Backup4" Then
                    My.Computer.FileSystem.DeleteFile(sFile)
                End If

            Next

            Error1 = 8
            For p = 3 To 1 Step -1

                For Each sFile As String In My.Computer.FileSystem.GetFiles((crtdir), FileIO.SearchOption.SearchTopLevelOnly)
                    sFilename = Right(sFile, 11)
                    If Mid(sFilename, 1, 7) = "Backup" & p Then
                        ' Characters 9 to 11 of "BackupN.ext" are the extension, and that
                        ' extension picks the new file name. A file with any other extension is
                        ' renamed to the unchanged path.
                        tx = Mid(sFilename, 9, 3)
                        Select Case tx
                            Case "exe"
                                sFilename = "Dorbevio2Backup" + CStr(p + 1) + ".exe"
                            Case "dat"
                                sFilename = "Callbase2Backup" + CStr(p + 1) + ".dat"
                            Case "txt"
                                sFilename = "BaselocBackup" + CStr(p + 1) + ".txt"
                        End Select
                        My.Computer.FileSystem.RenameFile(sFile, sFilename)

                    End If


                Next
            Next
            'one time installation

            Error1 = 9
            'copying installation backup to 1. This overwrites the earlier version backup
            For Each sFile As String In My.Computer.FileSystem.GetFiles((crtdir), FileIO.SearchOption.SearchTopLevelOnly)
                ' The last 12 characters of Callbase2InstBack.dat are "InstBack.dat", with the
                ' extension at characters 10 to 12. Each installation backup is copied into the
                ' Backup1 slot that the renumbering has just freed.
                sFilename = Right(sFile, 12)
                If Mid(sFilename, 1, 8) = "InstBack" Then
                    Select Case Mid(sFilename, 10, 3)
                        Case "exe"
                            My.Computer.FileSystem.CopyFile(sFile, crtdir + "Dorbevio2Backup1.exe")
                        Case "dat"
                            My.Computer.FileSystem.CopyFile(sFile, crtdir + "Callbase2Backup1.dat")
                        Case "txt"
                            My.Computer.FileSystem.CopyFile(sFile, crtdir + "BaselocBackup1.txt")
                    End Select
                End If
            Next
        End If

        ' Deleting both installation backups means the next start no longer sees a new
        ' installation and takes the normal path.
        BaseName = "Callbase2.dat"

        Error1 = 10
        If My.Computer.FileSystem.FileExists(crtdir + "Callbase2InstBack.dat") = True Then
            My.Computer.FileSystem.DeleteFile(crtdir + "Callbase2InstBack.dat")
        End If
        If My.Computer.FileSystem.FileExists(crtdir + "Dorbevio2InstBack.exe") = True Then
            My.Computer.FileSystem.DeleteFile(crtdir + "Dorbevio2InstBack.exe")
        End If

        Error1 = 11
        If bShowHelp = True Then
            Help.ShowHelp("Help.xps", 0, "")
        End If

        If TestMsg <> "" Then Call BaseFile.ChangeBaseFile(TestMsg)

        Exit Sub

' The log is written before the program closes, because End stops everything after StartRestore.
p3:     Call BaseFile.ChangeBaseFile(TestMsg)
        Msg = "Dorbevio will close down and start the Restore program."

        Call Main.CallMessage(1, 2, 2, "DatConnect", "")
        Call Main.StartRestore()
        End

' Steps 1 and 2 are failed Opens that the caller checks through MsgCode 999. Steps above 6 belong
' to backup rotation and cleanup and are only logged. Every other step shows a connection error.
' In each case Resume Next continues with the following statement.
ext:    Select Case Error1
            Case 1, 2
                TestItem("errror code " & Error1)
                MsgCode = 999

            Case Is > 6
                'the software was restored from backup during the upgrade procedure (error in upgrade)
                TestItem("Error " & Error1 & " during backup")

            Case Else
                'last instruction in upgrade
                Msg = "Error " & Error1 & " connecting to database."
                TestItem(Msg)

                Call Main.CallMessage(4, 2, 2, "DatConnect", "")

        End Select
        Resume Next

    End Sub

    ''' <summary>
    ''' Version numbers are shown as number / 100 and remainder, for example 205 versus 206 gives
    ''' "2.5" and "2.6". Any inequality shows an error through CallMessage and returns False, and
    ''' callers then go to the Restore program.
    ''' </summary>
    Public Function CheckVersions(oldver As Integer, newver As Integer) As Boolean


        Dim v1 As String
        Dim v2 As String

        v1 = ""
        v2 = ""
        On Error Resume Next
        v1 = Int(oldver / 100) & "." & oldver - (Int(oldver / 100) * 100)
        v2 = Int(newver / 100) & "." & newver - (Int(newver / 100) * 100)

        If oldver <> newver Then

            Msg = "The database Version " + v1 + " is not compatible with Callaram2.exe Version " + v2
            Call Main.CallMessage(4, 2, 2, "DatConnect", "")
            Return (False)
        End If
        Return (True)

    End Function
    Public Function GetUpdate() As Boolean


        Dim x As Integer

        Dim tx As String
        Dim request As WebRequest
        Dim response As HttpWebResponse
        Dim responseStream As Stream
        Dim rtnD As Date
        Dim sr As StreamReader
        rtnD = CDate("01/01/2017")

        GetUpdate = False
        On Error GoTo x1
        'get the date of the latest version from the webpage
        tx = ""
        ' GetResponse throws on a failed request, and x1 catches it, so the StatusDescription test
        ' only filters other successful replies.
        ' The page's address is the app setting UpdatePage (App.config).
        request = WebRequest.Create(If(System.Configuration.ConfigurationManager.AppSettings("UpdatePage"), "http://www.updates.example/date.htm"))
        ' The date is the 10 characters that follow the first "***" on the page and must be
        ' convertible by CDate. If no marker is found, rtnD stays at 01/01/2017 and no update is
        ' reported.
        response = CType(request.GetResponse(), HttpWebResponse)
        If response.StatusDescription = "OK" Then
            responseStream = response.GetResponseStream()
            sr = New StreamReader(responseStream)
            tx = sr.ReadToEnd()

            For x = 1 To Len(tx)
                If Mid(tx, x, 3) = "***" Then
                    rtnD = CDate(Mid(tx, x + 3, 10))
                    Exit For
                End If

            Next

            sr.Close()
            responseStream.Close()
            response.Close()

            ' GetUpdate returns True as soon as a newer date is found, even if the user cancels.
            ' For the first prompt, MsgCode 1 stops, 4 runs DataBackup, and any other answer skips
            ' the backup and still asks whether to go to the download page.
            If rtnD > CDate(VerDate) Then
                'new version exists
                GetUpdate = True

                Msg = "An update to your version of Dorbevio 2 is available."
                Msg += "Do you want to back up your current database (strongly recommended)?"
                Msg += vbCrLf + vbCrLf + "(uncheck 'Auto' in 'DATA' if you do not want to see this message)"
                Call Main.CallMessage(2, 13, 4, "Check Update", "")

                Select Case MsgCode
                    Case 1
                        Exit Function
                    Case 4
                        Call DataBackup()
                End Select
                Msg = "Connecting to www.updates.example/download.html (Dorbevio will be closed)"
                Msg += vbCrLf + vbCrLf + "Continue?"
                Call Main.CallMessage(2, 12, 4, "Check Update", "")
                If MsgCode = 4 Then
                    Process.Start("http://www.updates.example/download.html")
                    Call Main.CloseAll(True)
                End If


            End If

        Else
            response.Close()
        End If


        Exit Function

x1:
        ' Only the streams and the response that were created before the failure are closed. The
        ' result keeps whatever value it had at that point.
        If sr IsNot Nothing Then sr.Close()
        If responseStream IsNot Nothing Then responseStream.Close()
        If response IsNot Nothing Then response.Close()
        Exit Function


    End Function
    ''' <summary>
    ''' Returns True only after the copy succeeds. Every cancel or error path returns the default
    ''' False.
    ''' </summary>
    Public Function DataBackup() As Boolean

        Dim sSaveName As String
        Dim sSaveFile As String
        Dim sSaveName1 As String
        Dim Error1 As Integer

        sSaveName = ""
        sSaveFile = ""
        sSaveName1 = ""

        'if callbase2.dat is on network drive or open elsewhere, this will fail
        On Error Resume Next

        Msg = "If you have customized data (e.g. saved routines) this procedure will save it "
        Msg += "in a copy of your database. You can then RE-IMPORT this data if needed."
        Msg += vbCrLf + "If you do not have customized data, Backup is not useful."
        Call Main.CallMessage(1, 3, 2, "Backup Database", "")
        If MsgCode = 1 Then
            Exit Function
        End If


' The default name ends in eight digits of today's date, so its last 7 characters can never be the
' reserved "Backup" plus a digit. The name dialog returns the edited text in Msg.
p1:     sSaveName = "CallBase2Backup" & Format(Today, "MMddyyyy")

        Msg = "Please confirm or edit the name of your database backup:"
        Call Main.CallMessage(1, 35, 6, "Backup Database", sSaveName)

        If MsgCode = 1 Then Exit Function
        sSaveName = Msg

        If Len(sSaveName) < 8 Then
            Msg = "The name must have min. 8 characters."
            Call Main.CallMessage(1, 3, 2, "Backup Database", "")
            If MsgCode = 1 Then
                Exit Function
            Else
                GoTo p1
            End If
        Else
            ' For example, "MyBackup3" ends in "Backup3", which matches the pattern the automatic
            ' rotation uses, so the user is asked for another name.
            sSaveName1 = Right(sSaveName, 7)
            If UCase(Mid(sSaveName1, 1, 6)) = "BACKUP" Then
                If IsNumeric(Mid(sSaveName1, 7, 1)) = True Then
                    Msg = "..." + sSaveName1 + " is a reserved identifier for auto-backup. Please modify the name."
                    Call Main.CallMessage(1, 3, 2, "Backup Database", "")
                    If MsgCode = 1 Then
                        Exit Function
                    Else
                        GoTo p1
                    End If

                End If
            End If


            On Error GoTo outer
            If IO.Directory.Exists(crtdir + "Archive") = False Then IO.Directory.CreateDirectory(crtdir + "Archive")
            ' Msg still holds the entered name here, because no message has been shown since the
            ' name dialog on this path.
            sSaveName = Msg + ".dat"
            sSaveFile = crtdir + "Archive\" + sSaveName

            If File.Exists(sSaveFile) Then
                Msg = sSaveName & " already exists in " + crtdir & "Archive."
                Msg += vbCrLf + vbCrLf + "Do you want to overwrite this file?"
                Call Main.CallMessage(2, 13, 3, "Backup Database", "")
                ' Answer 4 overwrites, 1 cancels, and 3 goes back to ask for another name. Error1
                ' = 1 marks a failed delete for the handler at outer.
                Select Case MsgCode
                    Case 4
                        Error1 = 1
                        'delete file
                        My.Computer.FileSystem.DeleteFile(sSaveFile)
                        GoTo p2
                    Case 1
                        Exit Function
                    Case 3
                        GoTo p1
                End Select

            End If
        End If

p2:
        'backup 'Callbase2.dat' in Dorbevio2 to 'SaveName' in 'Archive'
        Error1 = 2
        ' The live database named by BaseName is copied, so this can fail while another process
        ' holds the file open.
        My.Computer.FileSystem.CopyFile(crtdir + BaseName, sSaveFile)
        Msg = "The database backup has been saved as:"
        Msg = Msg + vbCrLf + vbCrLf + sSaveFile


        Call Main.CallMessage(1, 2, 2, "Backup Database", "")
        DataBackup = True
        Exit Function


' Error1 is 0 until the overwrite branch, so a failure before it is skipped with Resume Next.
' Steps 1 and 2 show their own message and leave the function without a backup.
outer:  Select Case Error1

            Case 0
                Resume Next

            Case 1
                Msg = "Could not delete file to overwrite. Make sure it is not in use."

            Case 2
                Msg = "Could not make backup copy of database. Please make a copy of " + crtdir + BaseName + " manually."

        End Select

        Call Main.CallMessage(4, 2, 2, "Backup Database", "")

        Exit Function

    End Function

End Module
