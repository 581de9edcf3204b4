' Holds the details of one picture list: title, content text, several counts, a speed and a
' command value, creation and update times as Unix numbers, and a thumbnail Uri. Every property is
' a DataMember, so the whole object goes through data-contract serialization. The Id overload
' hands its value on to IdObject.
Imports System.Runtime.Serialization

<DataContract()>
Public Class PictureList
    Inherits IdObject

    Public Sub New()
    End Sub

    Public Sub New(id As Id)
        MyBase.New(id)
    End Sub

    Private _Title As String
    <DataMember()>
    Public Property Title() As String
        Get
            Return Me._Title
        End Get
        Set(value As String)
            Me._Title = value
        End Set
    End Property

    Private _Content As String
    <DataMember()>
    Public Property Content() As String
        Get
            Return Me._Content
        End Get
        Set(value As String)
            Me._Content = value
        End Set
    End Property

    Private _Count As Integer
    <DataMember()>
    Public Property Count() As Integer
        Get
            Return Me._Count
        End Get
        Set(value As Integer)
            Me._Count = value
        End Set
    End Property

    Private _CommentCount As Integer
    <DataMember()>
    Public Property CommentCount() As Integer
        Get
            Return Me._CommentCount
        End Get
        Set(value As Integer)
            Me._CommentCount = value
        End Set
    End Property

    Private _PlayCount As Integer
    <DataMember()>
    Public Property PlayCount() As Integer
        Get
            Return Me._PlayCount
        End Get
        Set(value As Integer)
            Me._PlayCount = value
        End Set
    End Property

    Private _MyListCount As Integer
    <DataMember()>
    Public Property MyListCount() As Integer
        Get
            Return Me._MyListCount
        End Get
        Set(value As Integer)
            Me._MyListCount = value
        End Set
    End Property

    Private _Speed As Integer
    <DataMember()>
    Public Property Speed() As Integer
        Get
            Return Me._Speed
        End Get
        Set(value As Integer)
            Me._Speed = value
        End Set
    End Property

    Private _Command As String
    <DataMember()>
    Public Property Command() As String
        Get
            Return Me._Command
        End Get
        Set(value As String)
            Me._Command = value
        End Set
    End Property

    ''' <summary>
    ''' Kept as a raw Long, like MyListItem's times, with no conversion to Date in this class.
    ''' </summary>
    Private _CreateUnixTime As Long
    <DataMember()>
    Public Property CreateUnixTime() As Long
        Get
            Return Me._CreateUnixTime
        End Get
        Set(value As Long)
            Me._CreateUnixTime = value
        End Set
    End Property

    Private _UpdateUnixTime As Long
    <DataMember()>
    Public Property UpdateUnixTime() As Long
        Get
            Return Me._UpdateUnixTime
        End Get
        Set(value As Long)
            Me._UpdateUnixTime = value
        End Set
    End Property

    Private _ThumbnailUri As Uri
    <DataMember()>
    Public Property ThumbnailUri() As Uri
        Get
            Return Me._ThumbnailUri
        End Get
        Set(value As Uri)
            Me._ThumbnailUri = value
        End Set
    End Property


End Class
