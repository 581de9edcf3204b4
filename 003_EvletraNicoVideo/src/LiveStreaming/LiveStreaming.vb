' Turns raw strings from the comment server into message objects, and turns NG entries into
' regular-expression patterns. MessageBuilder picks a message type from the leading tag of each
' received value. NGWord stores one NG entry and, for word entries, derives RegExPattern once in
' its constructor. Plain words are escaped, real regexes are kept, and normalized words are
' rebuilt character by character from three shared lookup tables. The rebuilt pattern makes
' hiragana, katakana and half-width kana, ASCII and full-width forms, and upper and lower case all
' match each other, with spaces allowed between characters. The tables are built once, when the
' type is first used, and are only read afterward.
Imports System.Text
Imports System.Text.RegularExpressions

Namespace LiveStreaming

#Region "MessageBuilder"
    ''' <summary>FMSからのサーバメッセージを表す<see cref="Message" />を作成します。</summary>
    Friend NotInheritable Class MessageBuilder

        ''' <summary>FMSからのサーバメッセージを表す<see cref="Message" />オブジェクトを構築します。</summary>
        ''' <param name="value">コメントサーバから受信した値。</param>
        ''' <returns>FMSからのサーバメッセージを表す<see cref="Message" />。</returns>
        Public Shared Function BuildMessage(ByVal value As String) As Message
            ' The tests are prefix matches in this order. The trailing space in "<chat " keeps a
            ' "<chat_result" value out of the first branch, so it reaches the second. value must
            ' not be Nothing, or StartsWith throws.
            If value.StartsWith("<chat ") Then
                Return New LiveCommentMessage(value)
            ElseIf value.StartsWith("<chat_result") Then
                Return New LiveCommentResultMessage(value)
            ElseIf value.StartsWith("<thread") Then
                Return New LiveThreadMessage(value)
            Else
                ' Any other value, including an empty string, yields Nothing, so callers must
                ' check the result before using it.
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Private constructor: the class only offers the shared BuildMessage and is never
        ''' instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

    End Class
#End Region

#Region "NGWord"
    ''' <summary>
    ''' Seen from outside, an instance does not change: every public property is read-only, and only
    ''' RegExPattern has a setter, which is Friend.
    ''' </summary>
    Public Class NGWord

        Const REG_EX_IGNORE_OPTIONS As String = "[ 　]*"
        ''' <summary>
        ''' Maps one character either to a character-class body, which BuildRegExPattern wraps in [
        ''' ], or to a parenthesized alternation. All variants of a character share the same value,
        ''' so any variant gives the same pattern.
        ''' </summary>
        Private Shared RegExTable As Dictionary(Of Char, String) = InitializeRegExTable()
        ''' <summary>
        ''' Keyed by half-width kana that can take a voiced mark. It is consulted only when the next
        ''' source character is the half-width mark ﾞ, so the two-character pair becomes a single
        ''' group.
        ''' </summary>
        Private Shared VoicedSoundMarkRegExTable As Dictionary(Of Char, String) = InitializeVoicedSoundMarkRegExTable()
        ''' <summary>
        ''' Keyed by the half-width ﾊ row. It is consulted only when the next source character is
        ''' the half-width mark ﾟ.
        ''' </summary>
        Private Shared SemiVoicedSoundMarkRegExTable As Dictionary(Of Char, String) = InitializeSemiVoicedSoundMarkRegExTable()

        Private _SourceType As NGWordSourceType
        Private _Source As String
        Private _RegisteredUnixTime As Long
        Private _SourceIsRegEx As Boolean
        Private _SourceNeedNormalization As Boolean
        ''' <summary>
        ''' Set only for Word entries; for other source types it stays Nothing unless assigned
        ''' through the Friend setter.
        ''' </summary>
        Private _RegExPattern As String

        ''' <summary>NG元の情報の種類を取得します。</summary>
        ''' <value>NG元の情報の種類。</value>
        Public ReadOnly Property SourceType() As NGWordSourceType
            Get
                Return Me._SourceType
            End Get
        End Property

        ''' <summary>NG元情報を取得します。</summary>
        ''' <value>NG元情報。</value>
        Public ReadOnly Property Source() As String
            Get
                Return Me._Source
            End Get
        End Property

        ''' <summary>
        ''' Part of Equals and GetHashCode, so two entries that differ only in registration second
        ''' are distinct.
        ''' </summary>
        Public ReadOnly Property RegisteredUnixTime() As Long
            Get
                Return Me._RegisteredUnixTime
            End Get
        End Property

        ''' <summary>
        ''' 単語の場合に、<see cref="Source" />が<see cref="]Regex]" />であればtrue・<see cref="System.Text.RegularExpressions.Regex.Escape" />されていればfalseを返します。
        ''' </summary>
        ''' <value>正規表現ならばtrue・それ以外はfalse。</value>
        Public ReadOnly Property SourceIsRegEx() As Boolean
            Get
                Return Me._SourceIsRegEx
            End Get
        End Property

        ''' <summary><see cref="Source" />を<see cref="System.Text.RegularExpressions.Regex" />にて正規化する必要がある場合、true。</summary>
        ''' <value><see cref="Source" />を<see cref="System.Text.RegularExpressions.Regex" />にて正規化する必要がある場合、true。</value>
        Public ReadOnly Property SourceNeedNormalization() As Boolean
            Get
                Return Me._SourceNeedNormalization
            End Get
        End Property

        ''' <summary><see cref="NGWord" />の新しいインスタンスを初期化します。</summary>
        ''' <param name="sourceType">NG元の情報の種類を表す<see cref="NGWordSourceType" />。</param>
        ''' <param name="source">NG元。</param>
        ''' <param name="sourceIsRegEx">
        ''' <paramref name="sourceType" />が単語の場合に、<paramref name="source" />が<see cref="]Regex]" />であればtrue・<see cref="System.Text.RegularExpressions.Regex.Escape" />されていればfalse。
        ''' </param>
        ''' <param name="sourceNeedNormalization"><paramref name="source" />を<see cref="System.Text.RegularExpressions.Regex" />にて正規化する必要があればtrue。</param>
        ''' <param name="registeredUnixTime">登録時刻・秒まで(10桁)。</param>
        Public Sub New(ByVal sourceType As NGWordSourceType, ByVal source As String, ByVal sourceIsRegEx As Boolean, ByVal sourceNeedNormalization As Boolean, ByVal registeredUnixTime As Long)
            Me._SourceType = sourceType
            Me._Source = source
            Me._SourceIsRegEx = sourceIsRegEx
            Me._SourceNeedNormalization = sourceNeedNormalization
            Me._RegisteredUnixTime = registeredUnixTime

            ' The two flags choose the pattern. A plain word with normalization is rebuilt through
            ' the tables. A regex without metacharacters is also rebuilt, whatever
            ' sourceNeedNormalization says. Any other regex is used verbatim, and a plain word
            ' without normalization becomes an escaped literal.
            If sourceType = NGWordSourceType.Word Then
                'IDなら単語正規表現に変換しない
                If Not sourceIsRegEx AndAlso sourceNeedNormalization Then
                    Me.RegExPattern = BuildRegExPattern(Me)
                ElseIf sourceIsRegEx Then
                    If System.Text.RegularExpressions.Regex.Escape(source) = source Then
                        Me.RegExPattern = BuildRegExPattern(Me)
                    Else
                        ' It contains metacharacters, so it is treated as a real regex and used as
                        ' given, with no normalization.
                        Me.RegExPattern = source
                    End If
                Else
                    ' Neither regex nor normalization: the word is matched literally. For example,
                    ' "a.b" becomes "a\.b" and gets no case, width or kana folding.
                    Me.RegExPattern = System.Text.RegularExpressions.Regex.Escape(source)
                End If
            End If
        End Sub

        ''' <summary>指定した<see cref="Object">Object</see>が<see cref="NGWord" />と等しいかどうかを返します。</summary>
        ''' <param name="obj">比較する<see cref="Object">Object</see>。</param>
        ''' <returns>指定した<see cref="Object">Object</see>が<see cref="NGWord" />と等しければtrue・異なればfalse。</returns>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            ' Requires exactly the same runtime type, so an instance of a derived class never
            ' equals a base NGWord, even when all its fields match.
            If obj Is Nothing OrElse Not obj.GetType Is Me.GetType Then
                Return False
            End If
            Dim otherNGWord As NGWord = CType(obj, NGWord)
            ' All five constructor inputs must match. RegExPattern is not compared, since the
            ' constructor derives it from them.
            If otherNGWord.SourceType <> Me.SourceType OrElse _
                    otherNGWord.Source <> Me.Source OrElse _
                    otherNGWord.SourceIsRegEx <> Me.SourceIsRegEx OrElse _
                    otherNGWord.SourceNeedNormalization <> Me.SourceNeedNormalization OrElse _
                    otherNGWord.RegisteredUnixTime <> Me.RegisteredUnixTime Then
                Return False
            End If
            Return True
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' XORs the hashes of the same five fields that Equals compares, so equal entries get
            ' equal hashes. Source must not be Nothing here, or the call throws.
            Return Me.SourceType.GetHashCode Xor Me.Source.GetHashCode Xor Me.SourceIsRegEx.GetHashCode Xor Me.SourceNeedNormalization.GetHashCode Xor Me.RegisteredUnixTime.GetHashCode
        End Function

        ''' <summary>
        ''' Friend, so other code in the assembly can read or replace the derived pattern; within
        ''' this class it is written only by the constructor.
        ''' </summary>
        Friend Property RegExPattern() As String
            Get
                Return Me._RegExPattern
            End Get
            Set(ByVal value As String)
                Me._RegExPattern = value
            End Set
        End Property

        ''' <summary>
        ''' Walks Source one character at a time and emits one fragment per character, or per
        ''' kana-plus-mark pair, each followed by REG_EX_IGNORE_OPTIONS. The final separator is
        ''' trimmed off afterward.
        ''' </summary>
        Private Shared Function BuildRegExPattern(ByVal word As NGWord) As String
            Dim sb As New StringBuilder
            ' The padding space gives the last real character a next character to peek at. Because
            ' the loop stops at Length - 2, the padding itself is never emitted.
            Dim source As String = word.Source & " "

            For i As Integer = 0 To source.Length - 2
                Dim currentWord As Char = source.Chars(i) ' 対応する正規表現がみつかれば、それに置き換える
                Dim nextWord As Char = source.Chars(i + 1)
                ' A half-width kana followed by ﾞ is consumed as a pair, so "ｶﾞ" yields ([がガ]|ｶﾞ),
                ' which also matches が and ガ. A kana not in the table, such as ﾏ, falls through,
                ' and the mark is then escaped on its own.
                If nextWord = "ﾞ" AndAlso VoicedSoundMarkRegExTable.ContainsKey(currentWord) Then
                    sb.Append(VoicedSoundMarkRegExTable(currentWord) & REG_EX_IGNORE_OPTIONS)
                    ' Advancing i inside the For loop, on top of the step from Next, skips the
                    ' mark so it is not emitted a second time.
                    i += 1
                ElseIf nextWord = "ﾟ" AndAlso SemiVoicedSoundMarkRegExTable.ContainsKey(currentWord) Then
                    ' Same pairing for ﾟ: "ﾊﾟ" yields ([ぱパ]|ﾊﾟ).
                    sb.Append(SemiVoicedSoundMarkRegExTable(currentWord) & REG_EX_IGNORE_OPTIONS)
                    i += 1
                ElseIf RegExTable.ContainsKey(currentWord) Then
                    ' Values starting with ( are already complete groups, since half-width voiced
                    ' forms are two characters, so they must not be put inside brackets.
                    If (RegExTable(currentWord).StartsWith("(")) Then
                        sb.Append(RegExTable(currentWord) & REG_EX_IGNORE_OPTIONS)
                    Else
                        ' For example, "あ" becomes [アあｱ], which matches the hiragana, katakana and
                        ' half-width forms.
                        sb.Append("[" & RegExTable(currentWord) & "]" & REG_EX_IGNORE_OPTIONS)
                    End If
                Else
                    ' A character with no table entry is matched literally. Escape guards
                    ' metacharacters the tables lack, for example a space becomes "\ ".
                    sb.Append(Regex.Escape(currentWord) & REG_EX_IGNORE_OPTIONS)
                End If
            Next
            Return sb.ToString().Substring(0, sb.ToString().Length - REG_EX_IGNORE_OPTIONS.Length)
        End Function

#Region "初期化データ"
        ''' <summary>
        ''' Each value lists every form of one character, and every form is also a key with that
        ''' same value. Normalization is therefore symmetric: whichever form the NG word uses, all
        ''' forms match.
        ''' </summary>
        Private Shared Function InitializeRegExTable() As Dictionary(Of Char, String)
            '#同じ仮名を正規化
            Dim ret As New Dictionary(Of Char, String)
            ' Dictionary.Add throws on a repeated key. Because this runs from a shared field
            ' initializer, a duplicate would make the type's initialization fail, so each key must
            ' appear only once.
            ret.Add("。", "。｡")
            ret.Add("「", "「｢")
            ret.Add("」", "」｣")
            ret.Add("、", "、､")
            ret.Add("・", "・･")
            ret.Add("ヲ", "ヲをｦ")
            ret.Add("ァ", "ァぁｧ")
            ret.Add("ィ", "ィぃｨ")
            ret.Add("ゥ", "ゥぅｩ")
            ret.Add("ェ", "ェぇｪ")
            ret.Add("ォ", "ォぉｫ")
            ret.Add("ャ", "ャゃｬ")
            ret.Add("ュ", "ュゅｭ")
            ret.Add("ョ", "ョょｮ")
            ret.Add("ッ", "ッっｯ")
            ret.Add("ー", "ーーｰ")
            ret.Add("ア", "アあｱ")
            ret.Add("イ", "イいｲ")
            ret.Add("ウ", "ウうｳ")
            ret.Add("エ", "エえｴ")
            ret.Add("オ", "オおｵ")
            ret.Add("カ", "カかｶ")
            ret.Add("キ", "キきｷ")
            ret.Add("ク", "クくｸ")
            ret.Add("ケ", "ケけｹ")
            ret.Add("コ", "コこｺ")
            ret.Add("サ", "サさｻ")
            ret.Add("シ", "シしｼ")
            ret.Add("ス", "スすｽ")
            ret.Add("セ", "セせｾ")
            ret.Add("ソ", "ソそｿ")
            ret.Add("タ", "タたﾀ")
            ret.Add("チ", "チちﾁ")
            ret.Add("ツ", "ツつﾂ")
            ret.Add("テ", "テてﾃ")
            ret.Add("ト", "トとﾄ")
            ret.Add("ナ", "ナなﾅ")
            ret.Add("ニ", "ニにﾆ")
            ret.Add("ヌ", "ヌぬﾇ")
            ret.Add("ネ", "ネねﾈ")
            ret.Add("ノ", "ノのﾉ")
            ret.Add("ハ", "ハはﾊ")
            ret.Add("ヒ", "ヒひﾋ")
            ret.Add("フ", "フふﾌ")
            ret.Add("ヘ", "ヘへﾍ")
            ret.Add("ホ", "ホほﾎ")
            ret.Add("マ", "マまﾏ")
            ret.Add("ミ", "ミみﾐ")
            ret.Add("ム", "ムむﾑ")
            ret.Add("メ", "メめﾒ")
            ret.Add("モ", "モもﾓ")
            ret.Add("ヤ", "ヤやﾔ")
            ret.Add("ユ", "ユゆﾕ")
            ret.Add("ヨ", "ヨよﾖ")
            ret.Add("ラ", "ラらﾗ")
            ret.Add("リ", "リりﾘ")
            ret.Add("ル", "ルるﾙ")
            ret.Add("レ", "レれﾚ")
            ret.Add("ロ", "ロろﾛ")
            ret.Add("ワ", "ワわﾜ")
            ret.Add("ン", "ンんﾝ")
            ret.Add("を", "ヲをｦ")
            ret.Add("ぁ", "ァぁｧ")
            ret.Add("ぃ", "ィぃｨ")
            ret.Add("ぅ", "ゥぅｩ")
            ret.Add("ぇ", "ェぇｪ")
            ret.Add("ぉ", "ォぉｫ")
            ret.Add("ゃ", "ャゃｬ")
            ret.Add("ゅ", "ュゅｭ")
            ret.Add("ょ", "ョょｮ")
            ret.Add("っ", "ッっｯ")
            ret.Add("あ", "アあｱ")
            ret.Add("い", "イいｲ")
            ret.Add("う", "ウうｳ")
            ret.Add("え", "エえｴ")
            ret.Add("お", "オおｵ")
            ret.Add("か", "カかｶ")
            ret.Add("き", "キきｷ")
            ret.Add("く", "クくｸ")
            ret.Add("け", "ケけｹ")
            ret.Add("こ", "コこｺ")
            ret.Add("さ", "サさｻ")
            ret.Add("し", "シしｼ")
            ret.Add("す", "スすｽ")
            ret.Add("せ", "セせｾ")
            ret.Add("そ", "ソそｿ")
            ret.Add("た", "タたﾀ")
            ret.Add("ち", "チちﾁ")
            ret.Add("つ", "ツつﾂ")
            ret.Add("て", "テてﾃ")
            ret.Add("と", "トとﾄ")
            ret.Add("な", "ナなﾅ")
            ret.Add("に", "ニにﾆ")
            ret.Add("ぬ", "ヌぬﾇ")
            ret.Add("ね", "ネねﾈ")
            ret.Add("の", "ノのﾉ")
            ret.Add("は", "ハはﾊ")
            ret.Add("ひ", "ヒひﾋ")
            ret.Add("ふ", "フふﾌ")
            ret.Add("へ", "ヘへﾍ")
            ret.Add("ほ", "ホほﾎ")
            ret.Add("ま", "マまﾏ")
            ret.Add("み", "ミみﾐ")
            ret.Add("む", "ムむﾑ")
            ret.Add("め", "メめﾒ")
            ret.Add("も", "モもﾓ")
            ret.Add("や", "ヤやﾔ")
            ret.Add("ゆ", "ユゆﾕ")
            ret.Add("よ", "ヨよﾖ")
            ret.Add("ら", "ラらﾗ")
            ret.Add("り", "リりﾘ")
            ret.Add("る", "ルるﾙ")
            ret.Add("れ", "レれﾚ")
            ret.Add("ろ", "ロろﾛ")
            ret.Add("わ", "ワわﾜ")
            ret.Add("ん", "ンんﾝ")
            ret.Add("｡", "。｡")
            ret.Add("｢", "「｢")
            ret.Add("｣", "」｣")
            ret.Add("､", "、､")
            ret.Add("･", "・･")
            ret.Add("ｦ", "ヲをｦ")
            ret.Add("ｧ", "ァぁｧ")
            ret.Add("ｨ", "ィぃｨ")
            ret.Add("ｩ", "ゥぅｩ")
            ret.Add("ｪ", "ェぇｪ")
            ret.Add("ｫ", "ォぉｫ")
            ret.Add("ｬ", "ャゃｬ")
            ret.Add("ｭ", "ュゅｭ")
            ret.Add("ｮ", "ョょｮ")
            ret.Add("ｯ", "ッっｯ")
            ret.Add("ｰ", "ーーｰ")
            ret.Add("ｱ", "アあｱ")
            ret.Add("ｲ", "イいｲ")
            ret.Add("ｳ", "ウうｳ")
            ret.Add("ｴ", "エえｴ")
            ret.Add("ｵ", "オおｵ")
            ret.Add("ｶ", "カかｶ")
            ret.Add("ｷ", "キきｷ")
            ret.Add("ｸ", "クくｸ")
            ret.Add("ｹ", "ケけｹ")
            ret.Add("ｺ", "コこｺ")
            ret.Add("ｻ", "サさｻ")
            ret.Add("ｼ", "シしｼ")
            ret.Add("ｽ", "スすｽ")
            ret.Add("ｾ", "セせｾ")
            ret.Add("ｿ", "ソそｿ")
            ret.Add("ﾀ", "タたﾀ")
            ret.Add("ﾁ", "チちﾁ")
            ret.Add("ﾂ", "ツつﾂ")
            ret.Add("ﾃ", "テてﾃ")
            ret.Add("ﾄ", "トとﾄ")
            ret.Add("ﾅ", "ナなﾅ")
            ret.Add("ﾆ", "ニにﾆ")
            ret.Add("ﾇ", "ヌぬﾇ")
            ret.Add("ﾈ", "ネねﾈ")
            ret.Add("ﾉ", "ノのﾉ")
            ret.Add("ﾊ", "ハはﾊ")
            ret.Add("ﾋ", "ヒひﾋ")
            ret.Add("ﾌ", "フふﾌ")
            ret.Add("ﾍ", "ヘへﾍ")
            ret.Add("ﾎ", "ホほﾎ")
            ret.Add("ﾏ", "マまﾏ")
            ret.Add("ﾐ", "ミみﾐ")
            ret.Add("ﾑ", "ムむﾑ")
            ret.Add("ﾒ", "メめﾒ")
            ret.Add("ﾓ", "モもﾓ")
            ret.Add("ﾔ", "ヤやﾔ")
            ret.Add("ﾕ", "ユゆﾕ")
            ret.Add("ﾖ", "ヨよﾖ")
            ret.Add("ﾗ", "ラらﾗ")
            ret.Add("ﾘ", "リりﾘ")
            ret.Add("ﾙ", "ルるﾙ")
            ret.Add("ﾚ", "レれﾚ")
            ret.Add("ﾛ", "ロろﾛ")
            ret.Add("ﾜ", "ワわﾜ")
            ret.Add("ﾝ", "ンんﾝ")
            '#濁点付き文字の正規化
            ret.Add("が", "([がガ]|ｶﾞ)")
            ' Voiced kana map to a group rather than a class because their half-width form is two
            ' characters, a base kana plus ﾞ, which one character class cannot express.
            ret.Add("ぎ", "([ぎギ]|ｷﾞ)")
            ret.Add("ぐ", "([ぐグ]|ｸﾞ)")
            ret.Add("げ", "([げゲ]|ｹﾞ)")
            ret.Add("ご", "([ごゴ]|ｺﾞ)")
            ret.Add("ざ", "([ざザ]|ｻﾞ)")
            ret.Add("じ", "([じジ]|ｼﾞ)")
            ret.Add("ず", "([ずズ]|ｽﾞ)")
            ret.Add("ぜ", "([ぜゼ]|ｾﾞ)")
            ret.Add("ぞ", "([ぞゾ]|ｿﾞ)")
            ret.Add("だ", "([だダ]|ﾀﾞ)")
            ret.Add("ぢ", "([ぢヂ]|ﾁﾞ)")
            ret.Add("づ", "([づヅ]|ﾂﾞ)")
            ret.Add("で", "([でデ]|ﾃﾞ)")
            ret.Add("ど", "([どド]|ﾄﾞ)")
            ret.Add("ば", "([ばバ]|ﾊﾞ)")
            ret.Add("び", "([びビ]|ﾋﾞ)")
            ret.Add("ぶ", "([ぶブ]|ﾌﾞ)")
            ret.Add("べ", "([べベ]|ﾍﾞ)")
            ret.Add("ぼ", "([ぼボ]|ﾎﾞ)")
            ret.Add("ガ", "([がガ]|ｶﾞ)")
            ret.Add("ギ", "([ぎギ]|ｷﾞ)")
            ret.Add("グ", "([ぐグ]|ｸﾞ)")
            ret.Add("ゲ", "([げゲ]|ｹﾞ)")
            ret.Add("ゴ", "([ごゴ]|ｺﾞ)")
            ret.Add("ザ", "([ざザ]|ｻﾞ)")
            ret.Add("ジ", "([じジ]|ｼﾞ)")
            ret.Add("ズ", "([ずズ]|ｽﾞ)")
            ret.Add("ゼ", "([ぜゼ]|ｾﾞ)")
            ret.Add("ゾ", "([ぞゾ]|ｿﾞ)")
            ret.Add("ダ", "([だダ]|ﾀﾞ)")
            ret.Add("ヂ", "([ぢヂ]|ﾁﾞ)")
            ret.Add("ヅ", "([づヅ]|ﾂﾞ)")
            ret.Add("デ", "([でデ]|ﾃﾞ)")
            ret.Add("ド", "([どド]|ﾄﾞ)")
            ret.Add("バ", "([ばバ]|ﾊﾞ)")
            ret.Add("ビ", "([びビ]|ﾋﾞ)")
            ret.Add("ブ", "([ぶブ]|ﾌﾞ)")
            ret.Add("ベ", "([べベ]|ﾍﾞ)")
            ret.Add("ボ", "([ぼボ]|ﾎﾞ)")
            ' #半濁点付き文字の追加正規表現
            ret.Add("ぱ", "([ぱパ]|ﾊﾟ)")
            ' Semi-voiced kana follow the same scheme, with ﾟ as the second half-width character.
            ret.Add("ぴ", "([ぴピ]|ﾋﾟ)")
            ret.Add("ぷ", "([ぷプ]|ﾌﾟ)")
            ret.Add("ぺ", "([ぺペ]|ﾍﾟ)")
            ret.Add("ぽ", "([ぽポ]|ﾎﾟ)")
            ret.Add("パ", "([ぱパ]|ﾊﾟ)")
            ret.Add("ピ", "([ぴピ]|ﾋﾟ)")
            ret.Add("プ", "([ぷプ]|ﾌﾟ)")
            ret.Add("ペ", "([ぺペ]|ﾍﾟ)")
            ret.Add("ポ", "([ぽポ]|ﾎﾟ)")
            '#記号の正規化
            ret.Add("!", "\!！")
            ' Chr(34) is the double-quote character, which a VB string literal can hold only when
            ' doubled.
            ret.Add(Chr(34), "\u0022\uff02")
            ret.Add("#", "#＃")
            ret.Add("$", "$＄")
            ret.Add("%", "%％")
            ret.Add("&", "&＆")
            ret.Add("'", "'＇")
            ' Inside the brackets that BuildRegExPattern adds, ], \, ^ and - must stay escaped or
            ' the class changes meaning; an unescaped - would form a range. The other backslashes
            ' in these values are harmless.
            ret.Add("(", "\(（")
            ret.Add(")", "\)）")
            ret.Add("*", "\*＊")
            ret.Add("+", "\+＋")
            ret.Add(",", ",，")
            ret.Add("-", "\-－")
            ret.Add(".", ".．")
            ret.Add("/", "/／")
            '#数字の正規化
            ret.Add("0", "0０")
            ret.Add("1", "1１")
            ret.Add("2", "2２")
            ret.Add("3", "3３")
            ret.Add("4", "4４")
            ret.Add("5", "5５")
            ret.Add("6", "6６")
            ret.Add("7", "7７")
            ret.Add("8", "8８")
            ret.Add("9", "9９")
            '#記号の正規化パート2　(9で止まらない)
            ret.Add(":", ":：")
            ret.Add(";", ";；")
            ret.Add("<", "<＜")
            ret.Add("=", "=＝")
            ret.Add(">", ">＞")
            ret.Add("?", "\?？")
            ret.Add("@", "@＠")
            '#英字の大文字正規化
            ret.Add("A", "AaＡａ")
            ' Uppercase, lowercase, ASCII and full-width letters share one four-character class,
            ' so matching ignores case without any RegexOptions.
            ret.Add("B", "BbＢｂ")
            ret.Add("C", "CcＣｃ")
            ret.Add("D", "DdＤｄ")
            ret.Add("E", "EeＥｅ")
            ret.Add("F", "FfＦｆ")
            ret.Add("G", "GgＧｇ")
            ret.Add("H", "HhＨｈ")
            ret.Add("I", "IiＩｉ")
            ret.Add("J", "JjＪｊ")
            ret.Add("K", "KkＫｋ")
            ret.Add("L", "LlＬｌ")
            ret.Add("M", "MmＭｍ")
            ret.Add("N", "NnＮｎ")
            ret.Add("O", "OoＯｏ")
            ret.Add("P", "PpＰｐ")
            ret.Add("Q", "QqＱｑ")
            ret.Add("R", "RrＲｒ")
            ret.Add("S", "SsＳｓ")
            ret.Add("T", "TtＴｔ")
            ret.Add("U", "UuＵｕ")
            ret.Add("V", "VvＶｖ")
            ret.Add("W", "WwＷｗ")
            ret.Add("X", "XxＸｘ")
            ret.Add("Y", "YyＹｙ")
            ret.Add("Z", "ZzＺｚ")
            '#記号の正規化パート3（アルファベットと数字をつなげるここまで）
            ret.Add("[", "\[［")
            ' Backslash has only its escaped ASCII form, which inside brackets matches a literal
            ' backslash.
            ret.Add("\", "\\")
            ret.Add("]", "\]］")
            ret.Add("^", "\^＾")
            ret.Add("_", "_＿")
            ret.Add("`", "`｀")
            '#英字小文字の正規化
            ret.Add("a", "AaＡａ")
            ret.Add("b", "BbＢｂ")
            ret.Add("c", "CcＣｃ")
            ret.Add("d", "DdＤｄ")
            ret.Add("e", "EeＥｅ")
            ret.Add("f", "FfＦｆ")
            ret.Add("g", "GgＧｇ")
            ret.Add("h", "HhＨｈ")
            ret.Add("i", "IiＩｉ")
            ret.Add("j", "JjＪｊ")
            ret.Add("k", "KkＫｋ")
            ret.Add("l", "LlＬｌ")
            ret.Add("m", "MmＭｍ")
            ret.Add("n", "NnＮｎ")
            ret.Add("o", "OoＯｏ")
            ret.Add("p", "PpＰｐ")
            ret.Add("q", "QqＱｑ")
            ret.Add("r", "RrＲｒ")
            ret.Add("s", "SsＳｓ")
            ret.Add("t", "TtＴｔ")
            ret.Add("u", "UuＵｕ")
            ret.Add("v", "VvＶｖ")
            ret.Add("w", "WwＷｗ")
            ret.Add("x", "XxＸｘ")
            ret.Add("y", "YyＹｙ")
            ret.Add("z", "ZzＺｚ")
            '#記号の正規化パート4
            ret.Add("{", "\{｛")
            ret.Add("|", "\|｜")
            ret.Add("}", "\}｝")
            ret.Add("~", "~～")
            ' From here on, the full-width forms are added as keys, each with the value of its
            ' ASCII twin, so a full-width NG word normalizes the same way.
            ret.Add("！", "\!！")
            ' The full-width double quote is given by code point and shares the value of the
            ' Chr(34) entry.
            ret.Add(ChrW(&HFF02), "\u0022\uff02")
            ret.Add("＃", "#＃")
            ret.Add("＄", "$＄")
            ret.Add("％", "%％")
            ret.Add("＆", "&＆")
            ret.Add("＇", "'＇")
            ret.Add("（", "\(（")
            ret.Add("）", "\)）")
            ret.Add("＊", "\*＊")
            ret.Add("＋", "\+＋")
            ret.Add("，", ",，")
            ret.Add("－", "\-－")
            ret.Add("．", "\.．")
            ret.Add("／", "/／")
            ret.Add("０", "0０")
            ret.Add("１", "1１")
            ret.Add("２", "2２")
            ret.Add("３", "3３")
            ret.Add("４", "4４")
            ret.Add("５", "5５")
            ret.Add("６", "6６")
            ret.Add("７", "7７")
            ret.Add("８", "8８")
            ret.Add("９", "9９")
            ret.Add("：", ":：")
            ret.Add("；", ";；")
            ret.Add("＜", "<＜")
            ret.Add("＝", "=＝")
            ret.Add("＞", ">＞")
            ret.Add("？", "\?？")
            ret.Add("＠", "@＠")
            ret.Add("Ａ", "AaＡａ")
            ret.Add("Ｂ", "BbＢｂ")
            ret.Add("Ｃ", "CcＣｃ")
            ret.Add("Ｄ", "DdＤｄ")
            ret.Add("Ｅ", "EeＥｅ")
            ret.Add("Ｆ", "FfＦｆ")
            ret.Add("Ｇ", "GgＧｇ")
            ret.Add("Ｈ", "HhＨｈ")
            ret.Add("Ｉ", "IiＩｉ")
            ret.Add("Ｊ", "JjＪｊ")
            ret.Add("Ｋ", "KkＫｋ")
            ret.Add("Ｌ", "LlＬｌ")
            ret.Add("Ｍ", "MmＭｍ")
            ret.Add("Ｎ", "NnＮｎ")
            ret.Add("Ｏ", "OoＯｏ")
            ret.Add("Ｐ", "PpＰｐ")
            ret.Add("Ｑ", "QqＱｑ")
            ret.Add("Ｒ", "RrＲｒ")
            ret.Add("Ｓ", "SsＳｓ")
            ret.Add("Ｔ", "TtＴｔ")
            ret.Add("Ｕ", "UuＵｕ")
            ret.Add("Ｖ", "VvＶｖ")
            ret.Add("Ｗ", "WwＷｗ")
            ret.Add("Ｘ", "XxＸｘ")
            ret.Add("Ｙ", "YyＹｙ")
            ret.Add("Ｚ", "ZzＺｚ")
            ret.Add("［", "\[［")
            ret.Add("］", "\]］")
            ret.Add("＾", "\^＾")
            ret.Add("＿", "_＿")
            ret.Add("｀", "`｀")
            ret.Add("ａ", "AaＡａ")
            ret.Add("ｂ", "BbＢｂ")
            ret.Add("ｃ", "CcＣｃ")
            ret.Add("ｄ", "DdＤｄ")
            ret.Add("ｅ", "EeＥｅ")
            ret.Add("ｆ", "FfＦｆ")
            ret.Add("ｇ", "GgＧｇ")
            ret.Add("ｈ", "HhＨｈ")
            ret.Add("ｉ", "IiＩｉ")
            ret.Add("ｊ", "JjＪｊ")
            ret.Add("ｋ", "KkＫｋ")
            ret.Add("ｌ", "LlＬｌ")
            ret.Add("ｍ", "MmＭｍ")
            ret.Add("ｎ", "NnＮｎ")
            ret.Add("ｏ", "OoＯｏ")
            ret.Add("ｐ", "PpＰｐ")
            ret.Add("ｑ", "QqＱｑ")
            ret.Add("ｒ", "RrＲｒ")
            ret.Add("ｓ", "SsＳｓ")
            ret.Add("ｔ", "TtＴｔ")
            ret.Add("ｕ", "UuＵｕ")
            ret.Add("ｖ", "VvＶｖ")
            ret.Add("ｗ", "WwＷｗ")
            ret.Add("ｘ", "XxＸｘ")
            ret.Add("ｙ", "YyＹｙ")
            ret.Add("ｚ", "ZzＺｚ")
            ret.Add("｛", "\{｛")
            ret.Add("｜", "\|｜")
            ret.Add("｝", "\}｝")
            ret.Add("～", "~～")
            Return ret
        End Function

        ''' <summary>
        ''' Only half-width base kana are keys here, because full-width voiced kana are single
        ''' characters that RegExTable already covers. Each value equals the RegExTable value of the
        ''' matching full-width voiced kana, so ｶ maps to the same group as が.
        ''' </summary>
        Private Shared Function InitializeVoicedSoundMarkRegExTable() As Dictionary(Of Char, String)
            Dim ret As New Dictionary(Of Char, String)
            ret.Add("ｶ", "([がガ]|ｶﾞ)")
            ret.Add("ｷ", "([ぎギ]|ｷﾞ)")
            ret.Add("ｸ", "([ぐグ]|ｸﾞ)")
            ret.Add("ｹ", "([げゲ]|ｹﾞ)")
            ret.Add("ｺ", "([ごゴ]|ｺﾞ)")
            ret.Add("ｻ", "([ざザ]|ｻﾞ)")
            ret.Add("ｼ", "([じジ]|ｼﾞ)")
            ret.Add("ｽ", "([ずズ]|ｽﾞ)")
            ret.Add("ｾ", "([ぜゼ]|ｾﾞ)")
            ret.Add("ｿ", "([ぞゾ]|ｿﾞ)")
            ret.Add("ﾀ", "([だダ]|ﾀﾞ)")
            ret.Add("ﾁ", "([ぢヂ]|ﾁﾞ)")
            ret.Add("ﾂ", "([づヅ]|ﾂﾞ)")
            ret.Add("ﾃ", "([でデ]|ﾃﾞ)")
            ret.Add("ﾄ", "([どド]|ﾄﾞ)")
            ret.Add("ﾊ", "([ばバ]|ﾊﾞ)")
            ret.Add("ﾋ", "([びビ]|ﾋﾞ)")
            ret.Add("ﾌ", "([ぶブ]|ﾌﾞ)")
            ret.Add("ﾍ", "([べベ]|ﾍﾞ)")
            ret.Add("ﾎ", "([ぼボ]|ﾎﾞ)")
            Return ret
        End Function

        ''' <summary>
        ''' Only the ﾊ row takes the semi-voiced mark, so this table has just these five keys.
        ''' </summary>
        Private Shared Function InitializeSemiVoicedSoundMarkRegExTable() As Dictionary(Of Char, String)
            Dim ret As New Dictionary(Of Char, String)
            ret.Add("ﾊ", "([ぱパ]|ﾊﾟ)")
            ret.Add("ﾋ", "([ぴピ]|ﾋﾟ)")
            ret.Add("ﾌ", "([ぷプ]|ﾌﾟ)")
            ret.Add("ﾍ", "([ぺペ]|ﾍﾟ)")
            ret.Add("ﾎ", "([ぽポ]|ﾎﾟ)")
            Return ret
        End Function
#End Region

    End Class
#End Region

End Namespace
