' Describes one entry of a mylist, filled by MyListClient from the API's item fields: its kind,
' its description, a view count, creation and update times as Unix numbers, and the referenced
' object in Data. Every property except Data is a DataMember, so Data is left out of data-contract
' serialization and comes back as Nothing.
Imports System.Runtime.Serialization

''' <summary>
''' マイリストの項目を表します。
''' </summary>
<DataContract()>
Public Class MyListItem
    Inherits IdObject

    Private DataId As Id

    ''' <summary>
    ''' The Id given here is the entry's own item_id, while Data carries the Id of the video it
    ''' points to.
    ''' </summary>
    Public Sub New(itemId As Id)
        MyBase.New(itemId)
    End Sub


    Private _Type As MyListItemType
    <DataMember()>
    Public Property [Type]() As MyListItemType
        Get
            Return Me._Type
        End Get
        Set(value As MyListItemType)
            Me._Type = value
        End Set
    End Property

    Private _Description As String
    ''' <summary>
    ''' マイリスト内で指定された項目の説明を取得または設定します。
    ''' </summary>
    <DataMember()>
    Public Property Description() As String
        Get
            Return Me._Description
        End Get
        Set(value As String)
            Me._Description = value
        End Set
    End Property

    Private _Data As IdObject
    Public Property Data() As IdObject
        Get
            Return Me._Data
        End Get
        Set(value As IdObject)
            Me._Data = value
        End Set
    End Property


    Private _MyViewCount As Integer
    <DataMember()>
    Public Property MyViewCount() As Integer
        Get
            Return Me._MyViewCount
        End Get
        Set(value As Integer)
            Me._MyViewCount = value
        End Set
    End Property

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

End Class
