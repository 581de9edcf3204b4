' Reads the signed-in user's default mylist through the JSON API. GetDefaultList fetches and
' deserializes the reply, lets RaiseExceptionIfNecessary turn a non-OK status into a
' NicoVideoException, then maps each mylistitem entry through ConvertToMyListItem.
Imports System.Net

Public Class MyListClient
    Inherits ClientBase

    Private Const ApiUrlFormat As String = "http://www.nicovideo.jp/api/{0}/{1}"

    Public Sub New()

    End Sub
    ''' <summary>
    ''' CookieUri names the same www host that ApiUrlFormat points to.
    ''' </summary>
    Public Sub New(userSession As Net.Cookie)
        Me.CookieUri = New Uri("http://www.nicovideo.jp")
        Me.UserSession = userSession
    End Sub

    Public Function GetDefaultList() As List(Of MyListItem)
        Dim response As String = Me.GetContent(New Uri(String.Format(ApiUrlFormat, "deflist", "list")))
        ' The status check comes before any other key is read, so a failed reply throws a
        ' NicoVideoException instead of a missing-key error.
        Dim deserialized As Dictionary(Of String, Object) = New Web.Script.Serialization.JavaScriptSerializer().DeserializeObject(response)
        Me.RaiseExceptionIfNecessary(deserialized)

        Dim items As New List(Of MyListItem)
        For Each itemElement In CType(deserialized("mylistitem"), Object())
            items.Add(Me.ConvertToMyListItem(itemElement))
        Next
        Return items
    End Function

    Private Function ConvertToMyListItem(hash As Dictionary(Of String, Object)) As MyListItem
        Dim itemId As String = Convert.ToString(hash("item_id"))
        Dim item As New MyListItem(New Id(itemId))
        item.Type = CType(Convert.ToInt32(hash("item_type")), MyListItemType)
        If item.Type <> MyListItemType.Video AndAlso item.Type <> MyListItemType.PictureList Then
            Debugger.Break()

        End If
        item.Description = Convert.ToString(hash("description"))
        item.MyViewCount = Convert.ToInt32(hash("watch"))
        item.CreateUnixTime = Convert.ToInt64(hash("create_time"))
        item.UpdateUnixTime = Convert.ToInt64(hash("update_time"))
        ' item_data is read as a nested dictionary; only its video_id and title reach the
        ' VideoInfo stored in Data.
        Dim detail As Dictionary(Of String, Object) = DirectCast(hash("item_data"), Dictionary(Of String, Object))
        item.Data = New VideoInfo(New Id(Convert.ToString(detail("video_id")))) With {.Title = Convert.ToString(detail("title"))}
        Return item
    End Function


    Private Sub RaiseExceptionIfNecessary(dictionary As Dictionary(Of String, Object))
        ' Status is upper-cased before the comparison, so "ok" and "OK" both pass.
        If dictionary.ContainsKey("status") AndAlso Convert.ToString(dictionary("status")).ToUpperInvariant() = "OK" Then
            Return
        End If
        ' An empty dictionary stands in when error is absent; a reply holding only the status
        ' "fail" throws with status "fail" and a code and description of Nothing.
        Dim errorContainer As New Dictionary(Of String, Object)
        If dictionary.ContainsKey("error") Then
            errorContainer = DirectCast(dictionary("error"), Dictionary(Of String, Object))
        End If
        Throw New NicoVideoException(status:=If(dictionary.ContainsKey("status"), Convert.ToString(dictionary("status")), Nothing), _
                                     errorCode:=If(errorContainer.ContainsKey("code"), Convert.ToString(errorContainer("code")), Nothing), _
                                     errorDescription:=If(errorContainer.ContainsKey("description"), Convert.ToString(errorContainer("description")), Nothing), _
                                     innerException:=Nothing)
    End Sub

End Class
