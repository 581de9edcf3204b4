' Channel data contract that adds nothing to ChannelCommunity beyond its constructors.
Imports System.Runtime.Serialization

''' <summary>
''' ユーザーが作成できるチャンネルを表すクラスです。
''' </summary>
<DataContract> _
Public Class Channel
    Inherits ChannelCommunity

    Public Sub New()
    End Sub

    Public Sub New(id As Id)
        MyBase.New(id)
    End Sub
End Class
