' Serializable base for channels and communities that adds a page address, a name and an icon
' address to the identifier inherited from IdObject.
Imports System.Runtime.Serialization

<DataContract> _
Public Class ChannelCommunity
    Inherits IdObject

    Public Sub New(id As Id)
        MyBase.New(id)
    End Sub

    Public Sub New(id As String)
        MyBase.New(id)
    End Sub

    Public Sub New()
    End Sub

    <DataMember> Public Property Uri As Uri
    <DataMember> Public Property Name As String
    <DataMember> Public Property IconUri As Uri
End Class
