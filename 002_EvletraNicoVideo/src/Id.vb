Imports System.Globalization
Imports System.Runtime.Serialization
Imports System.Text.RegularExpressions

''' <summary>
''' ニコニコ生放送及びセッションで使用される識別子を表すためのクラスです。
''' </summary>
<DataContract> _
Public Class Id
    ''' <summary>
    ''' 識別子の前の部分を取得または設定します。
    ''' </summary>
    ''' <remarks>
    ''' プレフィックスがない場合や不明なときは Nothing を返します。
    ''' </remarks>
    <DataMember()> _
    Public Property Prefix As String

    ''' <summary>
    ''' 識別子の数字部分を取得します。
    ''' </summary>
    <DataMember()> _
    Public Property Number As Integer

    Public Sub New()
    End Sub

    ''' <summary>
    ''' 【非推奨】数字だけの ID で <see cref="Id" /> クラスの新しいインスタンスを初期化します。
    ''' </summary>
    ''' <param name="number">
    ''' 数字だけの新しい生放送 ID を表す整数値。
    ''' </param>
    Public Sub New(number As Integer)
        Me.New(Nothing, number)
    End Sub

    ''' <summary>
    ''' 既存の ID (あるいは数字部分のみの ID) を表す文字列から <see cref="Id" /> クラスの新しいインスタンスを初期化します。
    ''' </summary>
    ''' <param name="id">
    ''' 既存の ID を表す <see cref="String" /> オブジェクト。
    ''' 数字のみの ID (例: 66200) や、ニコニコ生放送の ID (例: lv124567) を指定できます。
    ''' </param>
    ''' <remarks>
    ''' 引数で指定できるフォーマットについては $LINK:UriLoginNicoVideoHelp:ニコニコヘルプ$ に書かれています。
    ''' </remarks>
    Public Sub New(id As String)
        ConstructFrom(id)
    End Sub

    ''' <summary>
    ''' プレフィックスとその数字部分を与えて <see cref="Id" /> クラスの新しいインスタンスを初期化します。
    ''' </summary>
    ''' <param name="prefix">ID のプレフィックスを表す文字列。</param>
    ''' <param name="number">ID の数字部分。</param>
    ''' <exception cref="ArgumentOutOfRangeException">
    '''   <paramref name="number"/> が負の数です。
    ''' </exception>
    ''' <remarks>
    ''' 引数で指定できるフォーマットについては $LINK:UriLoginNicoVideoHelp:ニコニコヘルプ$ に書かれています。
    ''' </remarks>
    Public Sub New(prefix As String, number As Integer)
        ' Only the number is checked. Any prefix, including Nothing, is stored as given.
        If number < 0 Then
            Throw New ArgumentOutOfRangeException("number")
        End If

        _Prefix = prefix
        _Number = number
    End Sub

    Private Sub ConstructFrom(id As String)
        If id Is Nothing Then
            Throw New ArgumentNullException("id")
        End If

        ' Accepts an optional two lowercase letters followed by digits, e.g. "lv124567" gives
        ' prefix "lv" and number 124567, and "66200" gives no prefix. Uppercase letters, spaces
        ' and signs fail.
        Dim match As Match = Regex.Match(id, "^(?<prefix>[a-z]{2})?(?<number>\d+)$")

        If Not match.Success Then
            Throw New ArgumentException("IDの書式が不正です。")
        End If

        Dim number As Integer = 0

        ' The pattern already guarantees digits, so TryParse fails only on overflow, e.g.
        ' "2147483648".
        If Not Integer.TryParse(match.Groups("number").Value, number) Then
            Throw New ArgumentException("IDのが数字部分の値が大きすぎます。")
        End If

        ' An empty prefix group is stored as Nothing, so "66200" gives the same value as New
        ' Id(66200).
        _Prefix = If(match.Groups("prefix").Value = "", Nothing, match.Groups("prefix").Value)
        _Number = number
    End Sub

    ''' <summary>
    ''' この識別子の文字列表現を返します。
    ''' </summary>
    ''' <returns>この識別子の文字列表現。</returns>
    Public Overrides Function ToString() As String
        ' Invariant culture keeps the digits plain and unpadded, e.g. prefix "co" and number 1
        ' give "co1".
        Dim numString As String = Number.ToString(CultureInfo.InvariantCulture)

        If Prefix Is Nothing Then
            Return numString
        Else
            Return Prefix + numString
        End If
    End Function

    ''' <summary>
    ''' この ID がその ID と同じ値を表すかどうかをチェックする。
    ''' </summary>
    ''' <param name="obj">結果を比較するオブジェクト。</param>
    ''' <returns>この識別子と同じであれば True。同じでなければ False。</returns>
    Public Overrides Function Equals(obj As Object) As Boolean
        ' Requires the exact same type, so an instance of a derived class never equals a plain Id
        ' with the same values.
        If obj Is Nothing OrElse obj.GetType() IsNot Me.GetType Then
            Return False
        End If

        Dim other As Id = CType(obj, Id)

        ' Both parts must match, e.g. "lv1" and "co1" are different.
        Return other.Prefix = Prefix AndAlso other.Number = Number
    End Function

    ''' <summary>
    ''' この識別子のハッシュ値を返します。
    ''' </summary>
    ''' <returns>この関数はこのインスタンスが表す値のハッシュ値を返します。
    ''' </returns>
    Public Overrides Function GetHashCode() As Integer
        ' Int32.GetHashCode returns the value itself, so an Id without a prefix hashes to its
        ' number.
        If Prefix Is Nothing Then
            Return Number.GetHashCode()
        Else
            Return Prefix.GetHashCode() Xor Number.GetHashCode()
        End If
    End Function
End Class
