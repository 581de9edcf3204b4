''' <summary>メッセージサーバーの情報を表します。</summary>
Public NotInheritable Class MessageServer
    Public ReadOnly Property Address As String
    Public ReadOnly Property Port As Int32
    Public ReadOnly Property Thread As Int64

    ''' <summary>
    ''' Friend, so only this assembly creates instances; all three values are fixed once
    ''' constructed.
    ''' </summary>
    Friend Sub New(ByVal address As String, ByVal port As Integer, ByVal thread As Int64)
        Me.Address = address
        Me.Port = port
        Me.Thread = thread
    End Sub
End Class
