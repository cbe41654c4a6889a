''' <summary>
''' Each error is nested in this class, so its full name starts with Belvevan.Exceptions rather than
''' the namespace alone.
''' </summary>
Public Class Exceptions
    ''' <summary>
    ''' Thrown with the default message when the parameterless constructor is used; all three
    ''' constructors simply pass through to Exception.
    ''' </summary>
    Public Class ClientNotInitializedException
        Inherits Exception
        Public Sub New()
            MyBase.New("The client has not been initialized.")
        End Sub
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
        Public Sub New(message As String, inner As Exception)
            MyBase.New(message, inner)
        End Sub
    End Class

    ''' <summary>
    ''' Same constructor pattern as the other nested errors, with its own default message.
    ''' </summary>
    Public Class APIConnectionException
        Inherits Exception
        Public Sub New()
            MyBase.New("Failed to connect to the API.")
        End Sub
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
        Public Sub New(message As String, inner As Exception)
            MyBase.New(message, inner)
        End Sub
    End Class

    Public Class InvalidAPIResponseException
        Inherits Exception
        Public Sub New()
            MyBase.New("The API response is invalid or unexpected.")
        End Sub
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
        Public Sub New(message As String, inner As Exception)
            MyBase.New(message, inner)
        End Sub
    End Class

    ''' <summary>
    ''' This nested type is not System.TimeoutException, so a handler that catches that type will
    ''' not catch this one.
    ''' </summary>
    Public Class TimeoutException
        Inherits Exception
        Public Sub New()
            MyBase.New("The operation has timed out.")
        End Sub
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
        Public Sub New(message As String, inner As Exception)
            MyBase.New(message, inner)
        End Sub
    End Class

    Public Class APIOperationException
        Inherits Exception
        Public Sub New()
            MyBase.New("An error occurred during the API operation.")
        End Sub
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
        Public Sub New(message As String, inner As Exception)
            MyBase.New(message, inner)
        End Sub
    End Class

    ''' <summary>
    ''' Unlike the other nested errors, this name has no Exception suffix, so match it exactly when
    ''' catching it.
    ''' </summary>
    Public Class RetryLimitExceeded
        Inherits Exception
        Public Sub New()
            MyBase.New("Retry limit exceeded during the API operation.")
        End Sub
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
        Public Sub New(message As String, inner As Exception)
            MyBase.New(message, inner)
        End Sub
    End Class

    ''' <summary>
    ''' Derives from ApplicationException, not Exception, so it is the only error here that a
    ''' handler for ApplicationException catches.
    ''' </summary>
    Public Class APIRequestException
        Inherits ApplicationException

        ''' <summary>
        ''' The only constructor requires a message, and the inner exception defaults to Nothing
        ''' when it is omitted.
        ''' </summary>
        Public Sub New(ByVal message As String, Optional ByVal innerException As Exception = Nothing)
            MyBase.New(message, innerException)

        End Sub


    End Class
End Class
