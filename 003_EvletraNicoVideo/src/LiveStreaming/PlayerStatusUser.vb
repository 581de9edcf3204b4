' Represents the viewer described in a getplayerstatus response, adding room label, seat number,
' age, sex, prefecture ID, premium flag and join flag to the base User. The values live in a
' nested InternalBuilder held in the Friend Builder field. Code in this assembly writes them
' through the builder, while outside code sees only read-only properties that each return the
' matching builder value. Every constructor creates the builder, so Builder is not Nothing after
' construction.
Namespace LiveStreaming

    Public NotInheritable Class PlayerStatusUser : Inherits User

        ''' <summary>
        ''' State shared between loader and reader: PlayerStatus.Fill writes here and the public
        ''' getters read the same object, so a change made through Builder shows up at once.
        ''' </summary>
        Friend Builder As InternalBuilder

        Friend Sub New()

            Me.Builder = New InternalBuilder()

        End Sub

        Public Sub New(ByVal idNumber As Integer)

            ' Builds an Id with Nothing as its first argument and the number as its second, then
            ' hands that Id to User.
            MyBase.New(New Id(Nothing, idNumber))

            Me.Builder = New InternalBuilder()

        End Sub

        Public Sub New(ByVal id As Id)

            MyBase.New(id)

            Me.Builder = New InternalBuilder()

        End Sub

        ''' <summary>
        ''' Returns Nothing until something sets the builder's label.
        ''' </summary>
        Public ReadOnly Property RoomLabel() As String

            Get

                Return Me.Builder.RoomLabel

            End Get

        End Property

        Public ReadOnly Property RoomSeatNo() As Integer

            Get

                Return Me.Builder.RoomSeatNo

            End Get

        End Property

        ''' <summary>
        ''' Age, Sex and PrefectureId are 0 whenever the response lacked a parsable integer, because
        ''' PlayerStatus.Fill writes them through Int32.TryParse.
        ''' </summary>
        Public ReadOnly Property Age() As Integer

            Get

                Return Me.Builder.Age

            End Get

        End Property

        Public ReadOnly Property Sex() As Integer

            Get

                Return Me.Builder.Sex

            End Get

        End Property

        Public ReadOnly Property PrefectureId() As Integer

            Get

                Return Me.Builder.PrefectureId

            End Get

        End Property

        Public ReadOnly Property IsPremium() As Boolean

            Get

                Return Me.Builder.IsPremium

            End Get

        End Property

        Public ReadOnly Property Joined() As Boolean

            Get

                Return Me.Builder.Joined

            End Get

        End Property

        ''' <summary>
        ''' A plain mutable holder with no validation; Friend visibility keeps its setters out of
        ''' reach of code outside the assembly.
        ''' </summary>
        Friend NotInheritable Class InternalBuilder

            Private _RoomLabel As String

            Private _RoomSeatNo As Integer

            Private _Age As Integer

            Private _Sex As Integer

            Private _PrefectureId As Integer

            Private _IsPremium As Boolean

            Private _Joined As Boolean

            Public Property RoomLabel() As String

                Get

                    Return _RoomLabel

                End Get

                Set(ByVal value As String)

                    _RoomLabel = value

                End Set
            End Property

            Public Property RoomSeatNo() As Integer

                Get

                    Return _RoomSeatNo

                End Get

                Set(ByVal value As Integer)

                    _RoomSeatNo = value

                End Set
            End Property

            Public Property Age() As Integer

                Get

                    Return _Age

                End Get

                Set(ByVal value As Integer)

                    _Age = value

                End Set
            End Property

            Public Property Sex() As Integer

                Get

                    Return _Sex

                End Get

                Set(ByVal value As Integer)

                    _Sex = value

                End Set
            End Property

            Public Property PrefectureId() As Integer

                Get

                    Return _PrefectureId

                End Get

                Set(ByVal value As Integer)

                    _PrefectureId = value

                End Set
            End Property

            Public Property IsPremium() As Boolean

                Get

                    Return _IsPremium

                End Get

                Set(ByVal value As Boolean)

                    _IsPremium = value

                End Set
            End Property

            Public Property Joined() As Boolean

                Get

                    Return _Joined

                End Get

                Set(ByVal value As Boolean)

                    _Joined = value

                End Set
            End Property

        End Class

    End Class

End Namespace
