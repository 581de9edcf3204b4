''' <summary>
''' Client base carrying an Id. The Id constructor rejects Nothing, while the parameterless
''' constructor leaves Id unset.
''' </summary>
Public MustInherit Class IdClientBase
    Inherits ClientBase

    Protected Sub New()
    End Sub

    Protected Sub New(id As Id)
        If id Is Nothing Then
            Throw New ArgumentNullException("id")
        End If
        _Id = id
    End Sub

    Public Property Id As Id
End Class
