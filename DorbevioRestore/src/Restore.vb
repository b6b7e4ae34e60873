Imports System.IO

''' <summary>
''' Puts a backed-up installation back in the program's folder, in the file scheme that
''' Dorbevio's DatConnect keeps: Dorbevio2, Callbase2 and Baseloc with the suffix InstBack
''' for the last working installation, or BackupN for the numbered backups.
''' Each returns the message that tells the user the outcome.
''' </summary>
Friend Module Restore

    Friend Function LastWorking(ByVal dir As String) As String
        Try
            PutBack(dir & "Dorbevio2InstBack.exe", dir & "Dorbevio2.exe")
            PutBack(dir & "Callbase2InstBack.dat", dir & "Callbase2.dat")
            If File.Exists(dir & "BaselocInstBack.txt") Then PutBack(dir & "BaselocInstBack.txt", dir & "Baseloc.txt")
            Return "The last working installation has been restored."
        Catch ex As Exception
            Return "The last working installation could not be restored: " & ex.Message
        End Try
    End Function

    Friend Function AutoBackup(ByVal dir As String, ByVal slot As Integer) As String
        Try
            'read the chosen backup first: the rotation below renames or deletes its files
            Dim exe As Byte() = File.ReadAllBytes(dir & "Dorbevio2Backup" & slot & ".exe")
            Dim dat As Byte() = File.ReadAllBytes(dir & "Callbase2Backup" & slot & ".dat")
            Dim txt As String = dir & "BaselocBackup" & slot & ".txt"
            Dim loc As Byte() = If(File.Exists(txt), File.ReadAllBytes(txt), Nothing)

            'save the present installation as Backup 1, renumbering the others as DatConnect does
            For Each nme As String In {"Dorbevio2Backup{0}.exe", "Callbase2Backup{0}.dat", "BaselocBackup{0}.txt"}
                If File.Exists(dir & String.Format(nme, 4)) Then File.Delete(dir & String.Format(nme, 4))
                For p As Integer = 3 To 1 Step -1
                    If File.Exists(dir & String.Format(nme, p)) Then File.Move(dir & String.Format(nme, p), dir & String.Format(nme, p + 1))
                Next
            Next
            File.Copy(dir & "Dorbevio2.exe", dir & "Dorbevio2Backup1.exe")
            File.Copy(dir & "Callbase2.dat", dir & "Callbase2Backup1.dat")
            Dim base As String = BaseFile.ReadBaseFile()
            If base <> "" Then File.WriteAllText(dir & "BaselocBackup1.txt", base)

            File.WriteAllBytes(dir & "Dorbevio2.exe", exe)
            File.WriteAllBytes(dir & "Callbase2.dat", dat)
            If loc IsNot Nothing Then File.WriteAllBytes(dir & "Baseloc.txt", loc)
            Return "Backup " & slot & " has been restored. The previous installation was saved as Backup 1."
        Catch ex As Exception
            Return "Backup " & slot & " could not be restored: " & ex.Message
        End Try
    End Function

    Private Sub PutBack(ByVal source As String, ByVal target As String)
        If File.Exists(target) Then File.Delete(target)
        File.Move(source, target)
    End Sub

End Module
