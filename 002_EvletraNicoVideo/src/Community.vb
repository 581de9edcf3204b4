' Community data contract that extends ChannelCommunity with a member count and a community level,
' both serialized.
Imports System.Runtime.Serialization

''' <summary>
''' ユーザーが作成できるコミュニティを表すクラスです。
''' </summary>
<DataContract> _
Public Class Community
    Inherits ChannelCommunity

    Public Sub New()
    End Sub

    Public Sub New(id As Id)
        MyBase.New(id)
    End Sub

    <DataMember()> Public Property MemberCount As Integer

    ''' <summary>
    ''' コミュニティレベルを取得します。
    ''' </summary>
    <DataMember()> Public Property Level As Integer
End Class
