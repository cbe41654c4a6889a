''' <summary>
''' File size cap of 150 * 1024 * 1024 = 157,286,400 bytes, with matching display text.
''' </summary>
Public Class Limits

    Public Const MaxFileSizeInBytes As Long = 150 * 1024 * 1024 '150 MB
    Public Const MaxFileSizeUserFriendly As String = "150 MB"

End Class
