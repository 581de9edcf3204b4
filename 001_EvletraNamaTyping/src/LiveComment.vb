''' <summary>生放送で受信したコメントです。</summary>
Public Class LiveComment
    Public Property Message As String
    Public Property No As Integer
    Public Property Premium As String
    Public Property Thread As String
    Public Property UserId As String
    ''' <summary>
    ''' Brackets are needed because Date is a Visual Basic keyword and type name.
    ''' </summary>
    Public Property [Date] As Date
    Public Property IsNG As Boolean
End Class
