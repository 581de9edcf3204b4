' Serializable base holding an Id. The string constructor parses text through Id's string
' constructor, which throws on malformed input.
Imports System.Runtime.Serialization

<DataContract> _
Public MustInherit Class IdObject
    Protected Sub New()
    End Sub

    Protected Sub New(id As Id)
        Me.Id = id
    End Sub

    Protected Sub New(id As String)
        Me.Id = New Id(id)
    End Sub

    <DataMember()> Public Property Id As Id
End Class
