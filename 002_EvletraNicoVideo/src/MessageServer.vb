' Holds one message server endpoint: an address, a port and a thread number, set together by the
' three-argument constructor or one at a time through the properties. Each property is a
' DataMember, so all three travel through data-contract serialization.
Imports System.Runtime.Serialization

<DataContract()>
Public NotInheritable Class MessageServer

    Public Sub New()
    End Sub

    Public Sub New(address As String, port As Integer, thread As Long)
        Me.Address = address
        Me.Port = port
        Me.Thread = thread
    End Sub

    Private _Address As String
    <DataMember()>
    Public Property Address() As String
        Get
            Return Me._Address
        End Get
        Set(value As String)
            Me._Address = value
        End Set
    End Property

    Private _Port As Integer
    <DataMember()>
    Public Property Port() As Integer
        Get
            Return Me._Port
        End Get
        Set(value As Integer)
            Me._Port = value
        End Set
    End Property

    Private _Thread As Long
    <DataMember()>
    Public Property Thread() As Long
        Get
            Return Me._Thread
        End Get
        Set(value As Long)
            Me._Thread = value
        End Set
    End Property

End Class
