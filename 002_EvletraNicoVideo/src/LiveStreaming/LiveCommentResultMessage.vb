' Builds a result message from XML text, reading a number and a result code from the root
' element's no and status attributes.
Option Strict On

Imports System.Xml.Linq

Imports System.Xml

Namespace LiveStreaming

    Public Class LiveCommentResultMessage
        Inherits Message

        Private _No As Integer
        Private _Status As Integer
        Private _Success As Boolean

        Public ReadOnly Property No As Integer
            Get
                Return _No
            End Get
        End Property

        Public ReadOnly Property Status As Integer
            Get
                Return _Status
            End Get
        End Property

        Public ReadOnly Property Success As Boolean
            Get
                Return _Success
            End Get
        End Property

        Friend Sub New(ByVal xmlText As String)
            MyBase.New(xmlText)

            Parse(XElement.Parse(xmlText))
        End Sub

        ''' <summary>
        ''' Success needs the status text to be exactly "0", so "00" gives Status 0 but Success
        ''' False; a missing or non-numeric attribute makes Integer.Parse throw, and the constructor
        ''' fails.
        ''' </summary>
        Private Sub Parse(ByVal xml As XElement)
            _No = Integer.Parse(xml.@no)
            _Success = (xml.@status = "0")
            _Status = Integer.Parse(xml.@status)
        End Sub

    End Class

End Namespace
