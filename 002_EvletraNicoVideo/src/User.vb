' Carries one user's profile values for data-contract serialization, keyed by the Id held in
' IdObject. Scrape.LoadUser sets only Name, so after it the other properties keep their defaults
' of zero and false.
Imports System.Runtime.Serialization

''' <summary>
''' ユーザーを表します。
''' </summary>
''' <remarks>ユーザーのプロフィールを取得します。</remarks>
<DataContract()>
Public Class User
    Inherits IdObject

    ''' <summary>
    ''' Idを指定して、ユーザーを表す新しいインスタンスを初期化します。
    ''' </summary>
    ''' <param name="id">ユーザーを識別する Id</param>
    Public Sub New(id As Id)
        MyBase.New(id)
    End Sub
    ''' <summary>
    ''' ユーザーを表す新しいインスタンスを初期化します。
    ''' </summary>
    Public Sub New()
    End Sub

    Private _Name As String

    ''' <summary>
    ''' ユーザーの名前を取得または設定します。
    ''' </summary>
    <DataMember()>
    Public Property Name() As String
        Get
            Return Me._Name
        End Get
        Set(value As String)
            Me._Name = value
        End Set
    End Property


    Private _Age As Integer
    ''' <summary>
    ''' ユーザーの年齢を取得または設定します。
    ''' </summary>
    ''' <remarks>ユーザーの生年月日は公開されていないため、ユーザーの年齢は表示年度で変化します。</remarks>
    <DataMember()>
    Public Property Age() As Integer
        Get
            Return Me._Age
        End Get
        Set(value As Integer)
            Me._Age = value
        End Set
    End Property

    ''' <summary>
    ''' Sex and PrefectureId are plain integer codes; this class maps neither to a meaning.
    ''' </summary>
    Private _Sex As Integer
    ''' <summary>
    ''' ユーザーの性別を表す数字を取得または設定します。
    ''' </summary>
    <DataMember()>
    Public Property Sex() As Integer
        Get
            Return Me._Sex
        End Get
        Set(value As Integer)
            Me._Sex = value
        End Set
    End Property

    Private _PrefectureId As Integer
    ''' <summary>
    ''' ユーザーの出身地区を表す数字を取得または設定します。
    ''' </summary>
    <DataMember()>
    Public Property PrefectureId() As Integer
        Get
            Return Me._PrefectureId
        End Get
        Set(value As Integer)
            Me._PrefectureId = value
        End Set
    End Property

    Private _IsPremium As Boolean
    ''' <summary>
    ''' ユーザーがプレミアムユーザーか無料ユーザーかなのかを表す値を取得または設定します。
    ''' </summary>
    ''' <returns>ユーザーがプレミアム ユーザーの場合は true、それ以外の場合は false。</returns>
    <DataMember()>
    Public Property IsPremium() As Boolean
        Get
            Return Me._IsPremium
        End Get
        Set(value As Boolean)
            Me._IsPremium = value
        End Set
    End Property

End Class
