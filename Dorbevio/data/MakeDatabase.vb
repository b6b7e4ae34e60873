Imports System.Data.OleDb
Imports System.IO
Imports System.Runtime.InteropServices

''' <summary>
''' Makes the Jet 4.0 databases Callbase2.dat and Blank.dat (same tables, no rows) from the script
''' Callbase2.sql. A step of Dorbevio's build on Windows only: ADOX and the Jet provider exist only
''' there, and only for 32-bit processes.
''' Arguments: the script, then the folder of Dorbevio2.exe.
''' </summary>
Module MakeDatabase

    ''' <summary>
    ''' The database password. It must stay the same as DataPwd in MainModule.vb, which opens both
    ''' files with it.
    ''' </summary>
    Const DataPwd As String = "<database-password>"

    Function Main(ByVal Args() As String) As Integer
        Dim Statements As List(Of String)
        Dim Folder As String
        Try
            Statements = ReadScript(Args(0))
            Folder = Path.GetFullPath(Args(1))
            MakeBase(Path.Combine(Folder, "Callbase2.dat"), Statements, True)
            MakeBase(Path.Combine(Folder, "Blank.dat"), Statements, False)
        Catch ex As Exception
            Console.Error.WriteLine("MakeDatabase: " & ex.Message)
            Return 1
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Jet runs one statement per command. A statement ends with a semicolon at the end of a line;
    ''' blank lines and lines starting with -- are left out.
    ''' </summary>
    Function ReadScript(ByVal FileName As String) As List(Of String)
        Dim Statements As New List(Of String)
        Dim Statement As String = ""
        For Each Line As String In File.ReadAllLines(FileName)
            Line = Line.Trim()
            If Line = "" Or Line.StartsWith("--") Then Continue For
            Statement &= If(Statement = "", "", " ") & Line
            If Statement.EndsWith(";") Then
                Statements.Add(Statement.TrimEnd(";"c))
                Statement = ""
            End If
        Next
        Return Statements
    End Function

    ''' <summary>
    ''' Replaces FileName with a new password-protected Jet 4.0 file made by ADOX, then runs the
    ''' CREATE TABLE statements, and the rest only when Rows is True.
    ''' </summary>
    Sub MakeBase(ByVal FileName As String, ByVal Statements As List(Of String), ByVal Rows As Boolean)
        Dim Connect As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & FileName & _
            ";Jet OLEDB:Database Password=" & DataPwd
        Dim Catalog As Object
        If File.Exists(FileName) Then File.Delete(FileName)
        ' Engine Type 5 is the Jet 4.0 format. The catalog holds the new file open until its
        ' connection is closed.
        Catalog = CreateObject("ADOX.Catalog")
        Catalog.Create(Connect & ";Jet OLEDB:Engine Type=5")
        Catalog.ActiveConnection.Close()
        Marshal.ReleaseComObject(Catalog)
        Using Connection As New OleDbConnection(Connect)
            Connection.Open()
            For Each Statement As String In Statements
                If Not Rows And Not Statement.StartsWith("CREATE ") Then Continue For
                Using Command As New OleDbCommand(Statement, Connection)
                    Try
                        Command.ExecuteNonQuery()
                    Catch ex As OleDbException
                        Throw New InvalidOperationException(ex.Message & " in " & Path.GetFileName(FileName) & ": " & Statement, ex)
                    End Try
                End Using
            Next
        End Using
        Console.WriteLine("MakeDatabase: " & FileName)
    End Sub

End Module
