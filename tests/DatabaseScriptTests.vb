Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' Callbase2.dat is made from Dorbevio/data/Callbase2.sql on Windows only; these tests catch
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

    Private Shared Function Key(cells As IEnumerable(Of String)) As String
        ' As FindForm builds it: each dancer as x, y and facing in two digits, sorted; Key1 adds up
        ' the three of each of the first four, Key2 lists their facings.
        Dim sorted = cells.Select(Function(c) c.Substring(1, 2) & c.Substring(5, 2) & c.Substring(9, 2)).OrderBy(Function(c) c, StringComparer.Ordinal).Take(4).ToList()
        Return String.Concat(sorted.Select(Function(c) (CInt(c.Substring(0, 2)) + CInt(c.Substring(2, 2)) + CInt(c.Substring(4, 2))).ToString("000"))) &
            String.Concat(sorted.Select(Function(c) c.Substring(4, 2)))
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

    <Fact>
    Public Sub EveryMoveIsKeyedByItsCallAndStartAndEndsInAFormationThatExists()
        Dim forms = Rows("Formations").Select(Function(r) CInt(r(0))).ToList()

        For Each mv In Rows("Moves")
            Assert.Equal(CInt(mv(1)) * 1000 + CInt(mv(2)), CInt(mv(0)))
            Assert.StartsWith("'" & CInt(mv(2)).ToString("000"), mv(3))
            For Each blk As Match In Regex.Matches(mv(3), "[X#]\d{4}(\d{3})")
                Assert.Contains(CInt(blk.Groups(1).Value), forms)
            Next
        Next
    End Sub

    <Fact>
    Public Sub EveryTurnOfAMoveGivesItsSignAsTheHexagonReadsIt()
        ' HexExMacroT takes a plain turn's amount only after a + or -, and the B, G, I and O turns.
        For Each mv In Rows("Moves")
            For Each turn As Match In Regex.Matches(mv(3), "T(.)")
                Assert.Contains(turn.Groups(1).Value, "+-BGIO")
            Next
        Next
    End Sub

    <Fact>
    Public Sub EveryRoutineNamesCallsAndFormationsThatExist()
        Dim calls = Rows("Calls").Select(Function(r) CInt(r(0))).Concat({0}).ToList()
        Dim forms = Rows("Formations").Select(Function(r) CInt(r(0))).ToList()

        For Each code In Rows("Modules").Select(Function(r) r(4)).Concat(Rows("PlayMods").Select(Function(r) r(5)))
            For Each rec As Match In Regex.Matches(code, "M(\d{3})\.(\d{3})")
                Assert.Contains(CInt(rec.Groups(1).Value), calls)
                Assert.Contains(CInt(rec.Groups(2).Value), forms)
            Next
        Next
    End Sub

    <Fact>
    Public Sub EveryCallTheCodeReadsByNumberHasARowWithAName()
        ' The generic labels and their spoken texts (ListCalls, LoadCallLabels), and the auto caller's way out.
        Dim names = Rows("Calls").ToDictionary(Function(r) CInt(r(0)), Function(r) r(4))

        For Each id In Enumerable.Range(981, 7).Concat(Enumerable.Range(1001, 7)).Concat({1011, 1012, 1013, 5, 48, 168})
            Assert.True(names.ContainsKey(id) AndAlso names(id) <> "NULL", id.ToString())
        Next
    End Sub

    <Fact>
    Public Sub EveryFormationIsFoundByItsKeysAndFaceRightOrLeftFromHomeEndsInOne()
        Dim forms = Rows("Formations")
        Dim keys = forms.Select(Function(r) r(50).Trim("'"c) & r(51).Trim("'"c)).ToList()

        For i = 0 To forms.Count - 1
            Assert.Equal(keys(i), Key(forms(i).Skip(1).Take(8)))
        Next
        ' FCR turns every dancer a quarter right (facing -8 of 32), FCL a quarter left; FCR twice.
        Dim home = forms.First(Function(r) r(0) = "2").Skip(1).Take(8).ToList()
        For Each turn In {-8, 8, -16}
            Assert.Contains(Key(home.Select(Function(c) c.Substring(0, 9) & ((CInt(c.Substring(9, 2)) + turn + 32) Mod 32).ToString("00"))), keys)
        Next
    End Sub

    <Fact>
    Public Sub NoSpokenTextIsOnForTwoCallsOfTheVoiceList()
        ' LoadCommands puts the Spk of each call that the voice window lists, and SpkCheck leaves on, in the grammar.
        Dim spoken = Rows("Calls").Where(Function(r) r(1) <> "9" AndAlso CInt(r(8)) < 2 AndAlso CInt(r(6)) > -1 AndAlso r(15) <> "NULL" AndAlso r(16) = "True").
            Select(Function(r) r(15).ToLower()).ToList()

        Assert.Equal(spoken.Distinct().Count(), spoken.Count)
    End Sub

End Class
