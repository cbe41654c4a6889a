''' <summary>
''' Numbered annotation kinds (files, comments, public gallery), with values starting at one.
''' </summary>
Public Enum AnnotationTypeE
    Files = 1
    Comments = 2
    PublicGallery = 3
End Enum
