Namespace LiveStreaming
    ''' <summary>NG元の情報の種類を表します。</summary>
    Public Enum NGWordSourceType
        ''' <summary>
        ''' Implicit values 0 to 3, with None as the default.
        ''' </summary>
        None
        Word
        Command
        Id
    End Enum
End Namespace
