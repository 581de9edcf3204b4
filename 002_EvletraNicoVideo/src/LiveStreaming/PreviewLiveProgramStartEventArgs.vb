Namespace LiveStreaming

	''' <summary>
	''' <see cref="PreviewLiveProgramStarting"/> イベントで使用されるデータを表します。
	''' </summary>
	Public Class PreviewLiveProgramStartEventArgs
		Inherits EventArgs

		''' <summary>
		''' 新しいオブジェクトを初期化します。
		''' </summary>
		''' <param name="program">開始対象のプログラム。</param>
		Public Sub New(program As LiveProgram)
			' With this overload, Error is Nothing.
			Me.New(program, Nothing)
		End Sub

		''' <summary>
		''' 例外を指定して、新しいオブジェクトを初期化します。
		''' </summary>
		''' <param name="error">この前のイベントで発生した例外。</param>
		''' <param name="program">開始対象のプログラム。</param>
		Public Sub New(program As LiveProgram, [error] As Exception)
			_LiveProgram = program
			_Error = [error]
		End Sub

#Region " Public Properties "

		Private _LiveProgram As LiveProgram
		''' <summary>
		''' 開始対象のプログラムを取得します。
		''' </summary>
		Public ReadOnly Property LiveProgram As LiveProgram
			Get
				Return _LiveProgram
			End Get
		End Property

		''' <summary>
		''' Starts False. Handlers may set it, and nothing in this class reads it.
		''' </summary>
		Private _Handled As Boolean
		''' <summary>
		''' このイベントが処理した後なのかどうかを示す値を取得または設定します。
		''' </summary>
		''' <value>
		''' イベントを処理し終えた場合には、<c>True</c>。
		''' それ以外の場合 (まだ処理中である場合) には、<c>False</c>。
		''' </value>
		Public Property Handled As Boolean
			Get
				Return _Handled
			End Get
			Set(value As Boolean)
				_Handled = value
			End Set
		End Property

		''' <summary>
		''' Holds an exception from an earlier step, not from this event. It is fixed when the
		''' object is constructed.
		''' </summary>
		Private _Error As Exception
		''' <summary>
		''' このイベントより前に発生した例外を取得します。
		''' </summary>
		''' <value>
		''' このイベントより前の処理で発生した例外。
		''' 例外が発生しなかった場合は <c>Nothing</c>。
		''' </value>
		Public ReadOnly Property [Error]() As Exception
			Get
				Return _Error
			End Get
		End Property

#End Region

	End Class

End Namespace
