Imports System.Runtime.Serialization
Imports System.Security.Permissions

''' <summary>
'''  <see cref="ClientBase"/> において発生する例外を表します。
''' </summary>
<Serializable()>
Public Class NicoVideoException
    Inherits Exception

    Private _Status As String

    ''' <summary>
    ''' 通信の結果として戻る Status の値を取得します。
    ''' </summary>
    ''' <returns>通信結果として戻る Status の値</returns>
    Public ReadOnly Property Status As String
        Get
            Return Me._Status
        End Get
    End Property

    Private _ErrorCode As String
    ''' <summary>
    ''' 通信の結果として戻るエラー コードの値を取得します。
    ''' </summary>
    ''' <returns>通信結果として戻るエラーコードの値</returns>
    Public ReadOnly Property ErrorCode As String
        Get
            Return Me._ErrorCode
        End Get
    End Property

    Private _ErrorDescription As String
    ''' <summary>
    ''' 通信の結果として戻るエラー内容の値を取得します。
    ''' </summary>
    ''' <returns>通信結果として戻るエラー内容の値</returns>
    Public ReadOnly Property ErrorDescription As String
        Get
            Return Me._ErrorDescription
        End Get
    End Property

    ''' <summary>
    ''' 新しいインスタンスを初期化します。
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' エラーを説明するメッセージを指定して新しいインスタンスを初期化します。
    ''' </summary>
    ''' <param name="message">エラーを説明するメッセージ</param>
    Public Sub New(message As String)
        MyBase.New(message)
    End Sub

    ''' <summary>
    ''' エラーを説明するメッセージと、その原因となった例外を指定して新しいインスタンスを初期化します。
    ''' </summary>
    ''' <param name="message">エラーを説明するメッセージ</param>
    ''' <param name="innerException">現在の例外の原因である例外</param>
    Public Sub New(message As String, innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

    ''' <summary>
    ''' Required by the Serializable pattern so the exception can be rebuilt after crossing a
    ''' serialization boundary; reads back the three values that GetObjectData writes.
    ''' </summary>
    Protected Sub New(info As SerializationInfo, context As StreamingContext)
        MyBase.New(info, context)
        Me._Status = info.GetString("Status")
        Me._ErrorCode = info.GetString("ErrorCode")
        Me._ErrorDescription = info.GetString("ErrorDescription")
    End Sub

    ''' <summary>
    ''' NicoVideo サーバーが返した Status 値、エラー コードを指定して新しいインスタンスを初期化します。
    ''' </summary>
    ''' <param name="status">通信の結果を示す Status の値</param>
    ''' <param name="errorCode">通信の結果を示す Error Code の値</param>
    ''' <param name="errorDescription">通信の結果を示す Error Description の値</param>
    ''' <param name="innerException">現在の例外の原因である例外</param>
    Public Sub New(status As String, errorCode As String, errorDescription As String, innerException As Exception)
        ' Passes a Nothing message, so the base Exception falls back to its default message
        ' text.
        Me.New(status, errorCode, errorDescription, Nothing, innerException)
    End Sub

    ''' <summary>
    ''' Every constructor that takes service values ends here; values are stored as given,
    ''' including Nothing.
    ''' </summary>
    Public Sub New(status As String, errorCode As String, errorDescription As String, message As String, innerException As Exception)
        MyBase.New(message, innerException)
        Me._Status = status
        Me._ErrorCode = errorCode
        Me._ErrorDescription = errorDescription
    End Sub

    ''' <summary>
    ''' シリアル化された例外の追加情報を設定します。
    ''' </summary>
    ''' <param name="info">シリアル化オブジェクトのデータを保持する<see cref="SerializationInfo"/>。</param>
    ''' <param name="context">転送元または転送先のコンテキストを含む<see cref="StreamingContext"/>。</param>
    ''' <exception cref="ArgumentNullException"><paramref name="info"/> is null.</exception>
    <SecurityPermission(SecurityAction.LinkDemand, Flags:=SecurityPermissionFlag.SerializationFormatter)> _
    Public Overrides Sub GetObjectData(info As SerializationInfo, context As StreamingContext)
        ' Base data is written first, then the three service values under the keys "Status",
        ' "ErrorCode" and "ErrorDescription", which any reader must use as well.
        MyBase.GetObjectData(info, context)
        info.AddValue("Status", Me.Status)
        info.AddValue("ErrorCode", Me.ErrorCode)
        info.AddValue("ErrorDescription", Me.ErrorDescription)
    End Sub

End Class
