''' <summary>
''' The client of the Belvevan API that write operations, reports, dynamic documents and web
''' sessions are sent through. Its requests are not written yet: the classes that call them stay
''' out of the build until they are (README, "Files left out of the build").
''' </summary>
Public Class BelvevanClientC
End Class
