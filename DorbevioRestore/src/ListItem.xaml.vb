''' <summary>
''' Pairs an ID and tag with a display name; ToString returns that name, which lists show and
''' callers compare.
''' </summary>
Friend Class ListItem
    Public ListItemID As Integer
    Public ListItemTag As String
    Public ListItemNme As String

    Public Sub New(ID As Integer, Tag As String, Text As String)
        ListItemID = ID
        ListItemTag = Tag
        ListItemNme = Text
    End Sub

    Public Overrides Function ToString() As String
        Return ListItemNme
    End Function
End Class
