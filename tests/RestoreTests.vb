Imports System.IO
Imports DorbevioRestore
Imports Xunit

Public Class RestoreTests

    ''' <summary>
    ''' Each file holds its own name as text, so a file's content shows where it came from; the
    ''' random temp folder ends in a separator so names append to it directly.
    ''' </summary>
    Private Shared Function NewFolder(ParamArray files As String()) As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(dir)
        For Each nme As String In files
            File.WriteAllText(dir & nme, nme)
        Next
        Return dir
    End Function

    <Fact>
    Public Sub LastWorkingPutsTheInstallationBackupInPlace()
        Dim dir As String = NewFolder("Dorbevio2.exe", "Callbase2.dat", "Dorbevio2InstBack.exe", "Callbase2InstBack.dat", "BaselocInstBack.txt")

        Restore.LastWorking(dir)

        ' Each working file must now hold the text of its InstBack file, and the InstBack database
        ' must be gone, so it was moved rather than copied.
        Assert.Equal("Dorbevio2InstBack.exe", File.ReadAllText(dir & "Dorbevio2.exe"))
        Assert.Equal("Callbase2InstBack.dat", File.ReadAllText(dir & "Callbase2.dat"))
        Assert.Equal("BaselocInstBack.txt", File.ReadAllText(dir & "Baseloc.txt"))
        Assert.False(File.Exists(dir & "Callbase2InstBack.dat"))
    End Sub

    <Fact>
    Public Sub AutoBackupRestoresTheChosenFilesAndSavesThePresentAsBackup1()
        Dim dir As String = NewFolder("Dorbevio2.exe", "Callbase2.dat",
                                      "Dorbevio2Backup1.exe", "Callbase2Backup1.dat",
                                      "Dorbevio2Backup4.exe", "Callbase2Backup4.dat")

        ' 4 chooses the backup to restore, and the returned message names that number.
        Dim msg As String = Restore.AutoBackup(dir, 4)

        ' Backup 4 becomes the working set, the old working exe becomes backup 1, and the old
        ' Callbase2 backup 1 moves up to backup 2.
        Assert.Equal("Dorbevio2Backup4.exe", File.ReadAllText(dir & "Dorbevio2.exe"))
        Assert.Equal("Callbase2Backup4.dat", File.ReadAllText(dir & "Callbase2.dat"))
        Assert.Equal("Dorbevio2.exe", File.ReadAllText(dir & "Dorbevio2Backup1.exe"))
        Assert.Equal("Callbase2Backup1.dat", File.ReadAllText(dir & "Callbase2Backup2.dat"))
        Assert.False(File.Exists(dir & "Callbase2Backup4.dat"))
        Assert.StartsWith("Backup 4 has been restored", msg)
    End Sub

End Class
