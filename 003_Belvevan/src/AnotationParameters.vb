''' <summary>
''' Holds the section and row ids and a destination, all fixed at construction, while text and an
''' attached file id start empty and are set through WithText and WithFile. Each of these mutates
''' this same instance and returns it, so calls can be chained. InFiles, InComments and
''' InPublicGallery each compare the destination with one AnnotationTypeE value, so at most one of
''' them is true.
''' </summary>
Public Class AnotationParameters


    Friend ReadOnly SectionId As Guid
    Friend ReadOnly RowId As Guid
    Friend ReadOnly Destination As AnnotationTypeE

    Friend Text As String = String.Empty
    Friend AttachedFileId As Guid = Guid.Empty

    Public Sub New(ByVal sectionId As Guid, ByVal rowId As Guid, ByVal destination As AnnotationTypeE)

        Me.SectionId = sectionId
        Me.RowId = rowId
        Me.Destination = destination

    End Sub

    Public Function WithText(ByVal text As String) As AnotationParameters
        Me.Text = text
        Return Me
    End Function

    Public Function WithFile(ByVal fileId As Guid) As AnotationParameters
        Me.AttachedFileId = fileId
        Return Me
    End Function

    Friend ReadOnly Property InFiles As Boolean
        Get
            Return Me.Destination = AnnotationTypeE.Files
        End Get
    End Property
    Friend ReadOnly Property InComments As Boolean
        Get
            Return Me.Destination = AnnotationTypeE.Comments
        End Get
    End Property
    Friend ReadOnly Property InPublicGallery As Boolean
        Get
            Return Me.Destination = AnnotationTypeE.PublicGallery
        End Get
    End Property

End Class
