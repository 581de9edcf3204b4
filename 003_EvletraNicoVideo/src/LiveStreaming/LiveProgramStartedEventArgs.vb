' Carries the data for the event raised when a live program starts or tries to start: the program
' and, when starting failed, the exception behind it. Both values are set once in a constructor
' and exposed only through read-only properties.
Namespace LiveStreaming
''' <summary>ある番組が開始したときに発生するイベントのデータを提供します。</summary>
Public Class LiveProgramStartedEventArgs
    Inherits System.EventArgs

    Private _LiveProgram As LiveProgram
    Private _Error As System.Exception

    ''' <summary>開始した（または開始しようとした）番組を示す<see cref="LiveProgram" />を取得します。</summary>
    ''' <value>開始した（または開始しようとした）番組を示す<see cref="LiveProgram" />。</value>
    Public ReadOnly Property LiveProgram() As LiveProgram
        Get
            Return Me._LiveProgram
        End Get
    End Property

    ''' <summary>発生する原因となった例外を取得します。</summary>
    ''' <value>発生する原因となった例外。</value>
    Public ReadOnly Property [Error]() As System.Exception
        Get
            Return Me._Error
        End Get
    End Property

    ''' <summary><see cref="LiveProgramStartedEventArgs" />の新しいインスタンスを初期化します。</summary>
    ''' <param name="program">開始した番組を示す<see cref="LiveProgram" />。</param>
    Public Sub New(ByVal program As LiveProgram)
        ' A program that started normally has no exception, so Error stays Nothing and handlers
        ' can test it for Nothing to tell success from failure.
        Me.New(program, Nothing)
    End Sub

    ''' <summary><see cref="LiveProgramStartedEventArgs" />の新しいインスタンスを初期化します。</summary>
    ''' <param name="program">開始した番組を示す<see cref="LiveProgram" />。</param>
    ''' <param name="error">発生した例外。</param>
    Public Sub New(ByVal program As LiveProgram, ByVal [error] As System.Exception)
        Me._LiveProgram = program
        Me._Error = [error]
    End Sub

End Class
End Namespace
