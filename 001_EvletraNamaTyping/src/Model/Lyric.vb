' Holds one lyric entry as plain data: a text in Words, two string lists that belong to it, and a
' Time value. It has no logic of its own and does not check or link its values; callers fill them
' in.
Imports System.Collections
Imports System.Collections.Generic

Namespace Model
    Public Class Lyric
        Private _words As String
        ''' <summary>
        ''' SubWords and Yomi have no setter, so each object keeps the same list for its whole life;
        ''' callers add items through the returned reference rather than replacing the list.
        ''' </summary>
        Private ReadOnly _subWords As IList(Of String) = New List(Of String)
        Private ReadOnly _yomi As IList(Of String) = New List(Of String)
        Private _time As Double

        Public Property Words() As String
            Get
                Return _words
            End Get
            Set(value As String)
                _words = value
            End Set
        End Property

        Public ReadOnly Property SubWords() As IList(Of String)
            Get
                Return _subWords
            End Get
        End Property

        Public ReadOnly Property Yomi() As IList(Of String)
            Get
                Return _yomi
            End Get
        End Property

        Public Property Time() As Double
            Get
                Return _time
            End Get
            Set(value As Double)
                _time = value
            End Set
        End Property
    End Class
End Namespace
