' Reads the default list through the JSON API and turns each returned item into a MyListItem.
' GetDefaultList fetches deflist/list and deserializes the reply with JavaScriptSerializer.
' RaiseExceptionIfNecessary then throws unless the status is ok, and every element of the
' mylistitem array is mapped through ConvertToMyListItem. MyListItem and User are plain data
' holders filled by callers.
Imports System.Web.Script.Serialization

''' <summary>マイリストの操作などを行うクラス。</summary>
Public Class MyListClient : Inherits ClientBase
    ''' <summary>
    ''' {0} is the API area and {1} the action, so GetDefaultList requests the path
    ''' api/deflist/list.
    ''' </summary>
    Private Const ApiUrlFormat As String = "http://www.nicovideo.jp/api/{0}/{1}"

    Public Sub New()
    End Sub
    Public Sub New(ByVal userSession As Net.Cookie)
        MyBase.New(userSession)
    End Sub

    Public Function GetDefaultList() As List(Of MyListItem)
        Dim result As String = GetContent(New Uri(String.Format(ApiUrlFormat, "deflist", "list")))
        Dim serializer As New JavaScriptSerializer()
        ' JavaScriptSerializer maps JSON objects to Dictionary(Of String, Object) and arrays to
        ' Object(), which the late-bound assignments here and below rely on.
        Dim deserialized As Dictionary(Of String, Object) = serializer.DeserializeObject(result)
        RaiseExceptionIfNecessary(deserialized)

        Dim mylistItems As New List(Of MyListItem)
        ' A reply without a mylistitem key throws KeyNotFoundException, and an empty array yields
        ' an empty list.
        Dim items As Object() = deserialized("mylistitem")
        For Each itemElement In items
            mylistItems.Add(Me.ConvertToMyListItem(itemElement))
        Next
        Return mylistItems
    End Function

    Private Function ConvertToMyListItem(ByVal hash As Dictionary(Of String, Object)) As MyListItem
        Dim itemId As String = Convert.ToString(hash("item_id"))
        Dim item As New MyListItem(New Id(itemId))
        item.Type = CType(Convert.ToInt32(hash("item_type")), MyListItemType)
        ' Item types other than Video and PictureList call Debugger.Break; when execution
        ' continues, the item is converted the same way.
        If item.Type <> MyListItemType.Video AndAlso _
           item.Type <> MyListItemType.PictureList Then
            Debugger.Break()
        End If
        item.Description = Convert.ToString(hash("description"))
        item.MyViewCount = Convert.ToInt32(hash("watch"))
        item.CreateUnixTime = Convert.ToInt64(hash("create_time"))
        item.UpdateUnixTime = Convert.ToInt64(hash("update_time"))

        ' Data is always built as a VideoInfo from video_id and title, whatever the item type.
        Dim itemData As Dictionary(Of String, Object) = CType(hash("item_data"), Dictionary(Of String, Object))
        item.Data = New VideoInfo(New Id(Convert.ToString(itemData("video_id")))) With {.Title = Convert.ToString(itemData("title"))}

        Return item
    End Function

    Private Sub RaiseExceptionIfNecessary(ByVal dictionary As Dictionary(Of String, Object))
        ' Status is compared case-insensitively, so ok and OK both pass; a missing status key also
        ' throws.
        If dictionary.ContainsKey("status") AndAlso _
           Convert.ToString(dictionary("status")).ToUpperInvariant() = "OK" Then
        Else
            ' Starting empty means that a reply without an error object yields Nothing for both
            ' code and description.
            Dim errorContainer As New Dictionary(Of String, Object)

            If dictionary.ContainsKey("error") Then
                errorContainer = CType(dictionary("error"), Dictionary(Of String, Object))
            End If
            Throw New NicoVideoException(If(dictionary.ContainsKey("status"), Convert.ToString(dictionary("status")), Nothing), _
                                         If(errorContainer.ContainsKey("code"), Convert.ToString(errorContainer("code")), Nothing), _
                                         If(errorContainer.ContainsKey("description"), Convert.ToString(errorContainer("description")), Nothing), _
                                         Nothing)
        End If
    End Sub
End Class

Public Class MyListItem : Inherits IdObject
    Private DataId As Id

    Public Sub New(ByVal itemId As Id)
        MyBase.New(itemId)
    End Sub

    Public Property Type As MyListItemType
    Public Property Description As String
    Public Property Data As IdObject
    Public Property MyViewCount As Int32
    Public Property CreateUnixTime As Int64
    Public Property UpdateUnixTime As Int64
End Class

''' <summary>ニコニコ・ユーザーを表します。</summary>
Public Class User : Inherits IdObject
    Public Sub New(ByVal id As Id)
        MyBase.New(id)
    End Sub
    Friend Sub New()
    End Sub

    Public Property Name As String
End Class
