''' <summary>ニコニコ動画クライアントで発生した例外を表します。</summary>
<Serializable()>
Public Class NicoVideoException : Inherits Exception
    Public Sub New()
    End Sub
    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
    End Sub
    ''' <summary>
    ''' Restores the three fields from the same keys GetObjectData writes; renaming a key in only
    ''' one of the two places breaks deserialization.
    ''' </summary>
    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
        _Status = info.GetString("Status")
        _ErrorCode = info.GetString("ErrorCode")
        _ErrorDescription = info.GetString("ErrorDescription")
    End Sub
    ''' <summary>
    ''' Passes Nothing as the message, so Message falls back to the default Exception text.
    ''' </summary>
    Public Sub New(ByVal status As String, ByVal errorCode As String, ByVal errorDescription As String, ByVal innerException As Exception)
        Me.New(status, errorCode, errorDescription, Nothing, innerException)
    End Sub
    ''' <summary>
    ''' Status, code and description are kept apart from Message so callers can read the server's
    ''' error fields directly.
    ''' </summary>
    Public Sub New(ByVal status As String, ByVal errorCode As String, ByVal errorDescription As String, ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)

        _Status = status
        _ErrorCode = errorCode
        _ErrorDescription = errorDescription
    End Sub

    Public ReadOnly Property Status As String
    Public ReadOnly Property ErrorCode As String
    Public ReadOnly Property ErrorDescription As String

    ''' <summary>
    ''' LinkDemand requires the immediate caller to hold SerializationFormatter permission.
    ''' </summary>
    <Security.Permissions.SecurityPermission(Security.Permissions.SecurityAction.LinkDemand, Flags:=Security.Permissions.SecurityPermissionFlag.SerializationFormatter)> _
    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        ' Base state is written first, then the three extra values under the key names that the
        ' serialization constructor reads back.
        MyBase.GetObjectData(info, context)

        info.AddValue("Status", Status)
        info.AddValue("ErrorCode", ErrorCode)
        info.AddValue("ErrorDescription", ErrorDescription)
    End Sub
End Class
