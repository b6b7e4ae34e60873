Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' Callbase2.dat is made from 002_Dorbevio/data/Callbase2.sql on Windows only; these tests catch
''' here a row that Jet would refuse, or a move that the engine could not reach.
''' </summary>
Public Class DatabaseScriptTests

    Private Shared ReadOnly Script As String = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Callbase2.sql"))

    Private Shared Function Names(list As String) As String()
        Return Regex.Matches(list, "\[(\w+)\]").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).ToArray()
    End Function

    Private Shared Function Values(list As String) As String()
        Return Regex.Matches(list, "'(?:[^']|'')*'|[^,\s][^,]*").Cast(Of Match)().Select(Function(m) m.Value.Trim()).ToArray()
    End Function

    Private Shared Function Rows(table As String) As List(Of String())
        Return Regex.Matches(Script, "^INSERT INTO \[" & table & "\] \((.*?)\) VALUES \((.*)\);$", RegexOptions.Multiline).
            Cast(Of Match)().Select(Function(m) Values(m.Groups(2).Value)).ToList()
    End Function

    <Fact>
    Public Sub EveryRowGivesEachColumnOfItsTableInOrder()
        Dim tables = Regex.Matches(Script, "^CREATE TABLE \[(\w+)\] \((.*)\);$", RegexOptions.Multiline).Cast(Of Match)().
            ToDictionary(Function(m) m.Groups(1).Value, Function(m) Regex.Matches("(" & m.Groups(2).Value, "(?:\(|, )\[(\w+)\]").Cast(Of Match)().Select(Function(c) c.Groups(1).Value).ToArray())
        Dim inserts = Regex.Matches(Script, "^INSERT INTO \[(\w+)\] \((.*?)\) VALUES \((.*)\);$", RegexOptions.Multiline)

        Assert.NotEmpty(inserts)
        For Each m As Match In inserts
            Assert.True(tables.ContainsKey(m.Groups(1).Value), m.Value)
            Assert.Equal(tables(m.Groups(1).Value), Names(m.Groups(2).Value))
            Assert.Equal(tables(m.Groups(1).Value).Length, Values(m.Groups(3).Value).Length)
        Next
    End Sub

    <Fact>
    Public Sub EveryMoveJoinsACallAndAStartFormationThatExist()
        Dim calls = Rows("Calls").Select(Function(r) r(0)).ToList()
        Dim forms = Rows("Formations").Select(Function(r) r(0)).ToList()

        For Each mv In Rows("Moves")
            Assert.Contains(mv(1), calls)
            Assert.Contains(mv(2), forms)
        Next
    End Sub

End Class
