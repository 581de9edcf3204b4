''' <summary>
''' Data holder for a picture list identified by an Id; callers set its title, counts, command,
''' thumbnail and Int64 timestamps, and nothing here validates them.
''' </summary>
Public Class PictureList : Inherits IdObject
    Public Sub New(ByVal id As Id)
        MyBase.New(id)
    End Sub

    Public Property Title As String
    Public Property Content As String
    Public Property Count As Int32
    Public Property CommentCount As Int32
    Public Property PlayCount As Int32
    Public Property MyListCount As Int32
    Public Property Speed As Int32
    Public Property Command As String
    Public Property CreateUnixTime As Int64
    Public Property UpdateUnixTime As Int64
    Public Property ThumbnailUri As Uri
End Class
