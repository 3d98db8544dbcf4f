' One folder of the bookmark bar, as read from bookmarks.json. Each link is "Title|URL".
Public Class BookmarkFolder
    Public Property Name As String
    Public Property Color As String
    Public Property Links As List(Of String)
End Class
