' Reads all of Baseloc.txt from the application's base directory and returns its text, or an empty
' string if the file cannot be opened or read.
Imports System.IO

Public Class BaseFile

    Public Shared Function ReadBaseFile() As String
        Dim BaseFileStr As String
        Dim Base As String
        Try
            BaseFileStr = System.AppDomain.CurrentDomain.BaseDirectory & "Baseloc.txt"
            Using reader As StreamReader = New StreamReader(BaseFileStr)
                Base = reader.ReadToEnd()
            End Using
        Catch ex As Exception
            Base = ""
        End Try
        Return Base
    End Function
End Class
