''' <summary>ランキングに載る参加者です。</summary>
Public Class User
    Public Property Name As String
    ''' <summary>
    ''' Any Integer is accepted, including negative values.
    ''' </summary>
    Public Property Score As Integer
End Class
