''' <summary>
''' Exposes one shared Guid, parsed from a fixed literal when the class is first initialized.
''' </summary>
Public Class Constants
	Public Shared SystemUserID As Guid = Guid.Parse("b0b587b1-9d35-4feb-b7f4-721ea92b4c24")
End Class
