' Exception for sequence packaging failures that carries an error code and a relative path next to
' the message; as an InvalidOperationException, handlers for that base type also catch it.
Namespace Ectd
    Public NotInheritable Class EctdSequencePackageException
        Inherits InvalidOperationException

        Public Sub New(errorCode As String, message As String, Optional relativePath As String = Nothing, Optional innerException As Exception = Nothing)
            MyBase.New(message, innerException)
            ' A null code or path becomes an empty string, so these properties never return
            ' Nothing.
            Me.ErrorCode = If(errorCode, String.Empty)
            Me.RelativePath = If(relativePath, String.Empty)
        End Sub

        Public ReadOnly Property ErrorCode As String
        Public ReadOnly Property RelativePath As String
    End Class
End Namespace
