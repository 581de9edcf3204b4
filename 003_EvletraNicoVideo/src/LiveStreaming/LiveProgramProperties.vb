Namespace LiveStreaming
    ''' <summary><see cref="LiveProgram" />で値が設定されたプロパティを表します。</summary>
    <Flags()>
    Public Enum LiveProgramProperties
        ''' <summary>
        ''' Each member is a separate bit, so members combine with Or. For example, Title Or Kinds
        ''' is 257.
        ''' </summary>
        None = 0
        Title = 1
        Description = 2
        CasterName = 4
        CasterId = 8
        VisitorCount = 16
        CommentCount = 32
        StartDateTime = 64
        OfficialTag = 128
        Kinds = 256
        IsOnAir = 512
        Uri = 1024
    End Enum

    ''' <summary>生放送の種類を表します。</summary>
    <Flags()>
    Public Enum LiveProgramKinds
        ''' <summary>
        ''' Also bit flags: Face Or Reserved is 10.
        ''' </summary>
        None = 0
        MemberOnly = 1
        Face = 2
        Totsu = 4
        Reserved = 8
    End Enum
End Namespace
