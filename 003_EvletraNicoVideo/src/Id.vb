Imports System.Text.RegularExpressions
Imports System.Globalization

''' <summary>
''' ニコニコ動画のID値情報。
''' </summary>
Public Class Id

  ''' <summary>
  ''' ID値のプレフィックス情報
  ''' </summary>
  Private _Prefix As String
  ''' <summary>
  ''' ID値のプレフィックス情報を取得します。
  ''' </summary>
  ''' <returns>ID値のプレフィックス情報が入った文字列</returns>
  Public ReadOnly Property Prefix() As String
    Get
      Return Me._Prefix
    End Get
  End Property

  ''' <summary>
  ''' ID値の数字部分
  ''' </summary>
  Private _Number As Integer
  ''' <summary>
  ''' ID値の数字部分を取得します。
  ''' </summary>
  ''' <returns>ID値の数字部分</returns>
  Public ReadOnly Property Number() As Integer
    Get
      Return Me._Number
    End Get
  End Property

  ''' <summary>
  ''' 指定した数字からなるID値を持つ、新しい<see cref="Id"/>インスタンスを初期化します。
  ''' </summary>
  ''' <param name="number">数字部分の値</param>
  Public Sub New(ByVal number As Integer)
    ' Delegates to New(prefix, number), so a negative number throws ArgumentOutOfRangeException.
    Me.New(Nothing, number)
  End Sub

  ''' <summary>
  ''' 指定したURIから取得できるID値を持つ新しい<see cref="Id"/>インスタンスを初期化します。
  ''' </summary>
  ''' <param name="uri">ID値を含むURI</param>
  Public Sub New(ByVal uri As Uri)
    If uri Is Nothing Then
      Throw New ArgumentNullException("uri")
    End If

    Me.ConstructFrom(uri.Segments(uri.Segments.Length - 1))
  End Sub

  ''' <summary>
  ''' 指定した文字列から取得できるID値を持つ、新しい<see cref="Id"/>インスタンスを初期化します。
  ''' </summary>
  ''' <param name="id">ID値が示された文字列</param>
  Public Sub New(ByVal id As String)
    Me.ConstructFrom(id)
  End Sub

  ''' <summary>
  ''' 指定したプレフィックスと数字からなるID値を持つ、新しい<see cref="Id"/>インスタンスを初期化します。
  ''' </summary>
  ''' <param name="prefix">プレフィックス値</param>
  ''' <param name="number">数字部分の値</param>
  ''' <exception cref="ArgumentOutOfRangeException"><paramref name="number"/>が負の値です。</exception>
  Public Sub New(ByVal prefix As String, ByVal number As Integer)
    If number < 0 Then
      Throw New ArgumentOutOfRangeException("number")
    End If

    Me._Prefix = prefix
    Me._Number = number
  End Sub

  ''' <summary>
  ''' <see cref="Id._Prefix"/>と<see cref="Id._Number"/>をコンストラクトします。
  ''' </summary>
  ''' <param name="id">ID値が示された文字列</param>
  ''' <exception cref="ArgumentNullException"><paramref name="id"/>がNothingです。</exception>
  ''' <exception cref="ArgumentException">
  ''' IDの書式が間違っている、またはの<see cref="Id.Number"/>の値が大きすぎます。
  ''' </exception>
  Private Sub ConstructFrom(ByVal id As String)
    If id Is Nothing Then
      Throw New ArgumentNullException("id")
    End If

    ' An optional prefix of exactly two lowercase letters followed by one or more digits; "SM9",
    ' "abc1" and "sm" are rejected.
    Dim idMatch = Regex.Match(id, "^(?<prefix>[a-z]{2})?(?<number>\d+)$")

    If Not idMatch.Success Then
      Throw New ArgumentException("IDの書式が不正です。")
    End If

    Dim number As Integer
    ' The pattern allows any number of digits, so values above 2147483647 are caught here.
    If Not Integer.TryParse(idMatch.Groups("number").Value, number) Then
      Throw New ArgumentException("IDのが数字部分の値が大きすぎます。")
    End If

    ' An empty prefix group is stored as Nothing so parsed IDs without a prefix match those made
    ' by New(number).
    Me._Prefix = If(idMatch.Groups("prefix").Value = "", Nothing, idMatch.Groups("prefix").Value)
    Me._Number = number
  End Sub

  ''' <summary>
  ''' 現在のオブジェクトを表す文字列を返します。
  ''' </summary>
  ''' <returns>ID値</returns>
  Public Overrides Function ToString() As String
    ' Leading zeros are not kept: "sm009" parses to 9 and prints as "sm9".
    Dim idNumber = Number.ToString(CultureInfo.InvariantCulture)
    If Prefix Is Nothing Then
      Return idNumber
    Else
      Return Prefix & idNumber
    End If
  End Function

  ''' <summary>
  ''' 現在のオブジェクトと指定したオブジェクトが等しいかを判定します。
  ''' </summary>
  ''' <param name="obj">比較するオブジェクト</param>
  ''' <returns>現在のオブジェクトと等しい場合、true。それ以外の場合、false。</returns>
  Public Overrides Function Equals(ByVal obj As Object) As Boolean
    ' The runtime types must be identical, so an instance of a derived type never equals a plain
    ' Id.
    If (obj Is Nothing) OrElse Not (obj.GetType() Is Me.GetType()) Then
      Return False
    End If

    Dim other As Id = CType(obj, Id)
    Return (other.Prefix = Me.Prefix) AndAlso (other.Number = Me.Number)
  End Function

  ''' <summary>
  ''' 現在のオブジェクトのハッシュ関数を返します。
  ''' </summary>
  ''' <returns>ハッシュ関数の値</returns>
  Public Overrides Function GetHashCode() As Integer
    If Prefix IsNot Nothing Then
      ' Int32.GetHashCode returns the value itself, so an ID without a prefix hashes to its
      ' number.
      Return Prefix.GetHashCode() Xor Number.GetHashCode()
    Else
      Return Number.GetHashCode()
    End If
  End Function

End Class
