Namespace Ntfy
    ''' <summary>
    ''' Represents the result of a Ntfy operation, indicating success or failure with optional details.
    ''' </summary>
    Public Class NtfyResult
        ''' <summary>
        ''' Gets a value indicating whether the operation was successful.
        ''' </summary>
        Public Property IsSuccess As Boolean

        ''' <summary>
        ''' Gets the error message if the operation failed, otherwise null.
        ''' </summary>
        Public Property [ErrorMessage] As String

        ''' <summary>
        ''' Gets the message ID returned by the Ntfy server on successful send.
        ''' </summary>
        Public Property [MessageId] As String

        ''' <summary>
        ''' Creates a successful result with the specified message ID.
        ''' </summary>
        ''' <param name="messageId">Optional message ID from the Ntfy server</param>
        ''' <returns>A successful NtfyResult instance</returns>
        Public Shared Function Success(Optional messageId As String = Nothing) As NtfyResult
            ' Only IsSuccess and MessageId are set, so ErrorMessage stays Nothing. MessageId is
            ' also Nothing when no id is passed.
            Return New NtfyResult() With {.IsSuccess = True, .[MessageId] = messageId}
        End Function

        ''' <summary>
        ''' Creates a failed result with the specified error message.
        ''' </summary>
        ''' <param name="errorMessage">Description of why the operation failed</param>
        ''' <returns>A failed NtfyResult instance</returns>
        Public Shared Function Failure(errorMessage As String) As NtfyResult
            ' IsSuccess is False and MessageId stays Nothing. The message is stored as given, even
            ' if empty or Nothing, so IsSuccess, not ErrorMessage, tells the outcome.
            Return New NtfyResult() With {.IsSuccess = False, .[ErrorMessage] = errorMessage}
        End Function
    End Class

End Namespace
