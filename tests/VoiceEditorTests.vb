Imports Dorbevio
Imports Xunit

Public Class VoiceEditorTests

    ' The voice editor's A-Z box sorts the patter and module lists with List(Of ListItem).Sort().
    <Fact>
    Public Sub PatterItemsSortAToZIgnoringCase()
        Dim items As New List(Of MainModule.ListItem) From {
            New MainModule.ListItem(1, "True", "swing your partner"),
            New MainModule.ListItem(2, "True", "Allemande left"),
            New MainModule.ListItem(3, "True", "bow to the corner")}

        items.Sort()

        Assert.Equal({"Allemande left", "bow to the corner", "swing your partner"}, items.Select(Function(i) i.ListItemNme))
        Assert.Equal({2, 3, 1}, items.Select(Function(i) i.ListItemID))
    End Sub

End Class
