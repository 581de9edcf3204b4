' Event data sent before a live program starts: the program, an optional exception supplied by the
' raiser, and a Handled flag that handlers may set. The one-argument constructor delegates to the
' two-argument one with a Nothing error.
Namespace LiveStreaming

    Public Class PreviewLiveProgramStartEventArgs : Inherits EventArgs

        ' Fields

        Private _LiveProgram As LiveProgram

        Private _Handled As Boolean

        Private _Error As Exception

        ' Properties

        Public ReadOnly Property LiveProgram() As LiveProgram

            Get

                Return _LiveProgram

            End Get

        End Property

        ''' <summary>
        ''' The only writable member: it starts False, and handlers set it to report back to whoever
        ''' raised the event.
        ''' </summary>
        Public Property Handled() As Boolean

            Get

                Return _Handled

            End Get

            Set(ByVal value As Boolean)

                _Handled = value

            End Set

        End Property

        Public ReadOnly Property [Error]() As Exception

            Get

                Return _Error

            End Get

        End Property

        ' Constructors

        Public Sub New(ByVal program As LiveProgram)

            Me.New(program, Nothing)

        End Sub

        Public Sub New(ByVal program As LiveProgram, ByVal [error] As Exception)

            _LiveProgram = program

            _Error = [error]

        End Sub

    End Class

End Namespace
