''' <summary>
''' Holds the metadata of one stored file, either filled by hand through the empty constructor or
''' read from a JSON object whose Spanish-named keys (nombre, archivo, ruta, alto, ancho, tamano,
''' publico, vistaprevia and others) map onto the properties, with "" and 0 passed as fallbacks for
''' text and numbers. Mime and Extension pass through String.Intern, so repeated values across many
''' records share one string instance. IsImage compares Extension against a fixed list of raster and
''' vector image extensions. IsPublic is a field visible only inside the assembly, not a property.
''' </summary>
Public Class BelvevanFileDTO
	Public Property Id As Guid
    Public Property Name As String
    Public Property File As String

	Public Property Mime As String

    Public Property Path As String

    Public Property Extension As String


    Public Property Height As Integer

	Public Property Width As Integer
    Public Property CRC As String
    Friend IsPublic As Boolean


    Public Property SizeInBytes As Integer
    Public Property CompatibilityPreview As Boolean
    Public Property url_original As String
    Public Property url_1080 As String
    Public Property url_720 As String
    Public Property url_300 As String
    Public Property url_100 As String
    Public Property url_32 As String

	Public ReadOnly Property IsImage As Boolean
		Get
			Return Me.Extension.LikeM(
				"png", "jpg", "jpeg", "gif", "bmp", "tiff", "tif", "webp", "svg"
				)
		End Get
	End Property
	Public Sub New(obj As Text.Json.JsonElement)
		Me.Id = obj.ReadGuid("id")
        Me.Name = obj.ReadSTR("nombre", "")
        Me.File = obj.ReadSTR("archivo", "")
		Me.Mime = String.Intern(obj.ReadSTR("mime", ""))
        Me.Path = obj.ReadSTR("ruta", "")
        Me.Extension = String.Intern(obj.ReadSTR("extension", ""))
		Me.Height = obj.ReadINT("alto", 0)
		Me.Width = obj.ReadINT("ancho", 0)
        Me.CRC = obj.ReadSTR("crc", "")
		Me.IsPublic = obj.ReadBool("publico")
		Me.SizeInBytes = obj.ReadINT("tamano", 0)
        Me.CompatibilityPreview = obj.ReadBool("vistaprevia")
        Me.url_original = obj.ReadSTR("url_original", "")
        Me.url_1080 = obj.ReadSTR("url_1080", "")
        Me.url_720 = obj.ReadSTR("url_720", "")
        Me.url_300 = obj.ReadSTR("url_300", "")
        Me.url_100 = obj.ReadSTR("url_100", "")
        Me.url_32 = obj.ReadSTR("url_32", "")
    End Sub
    Public Sub New()

    End Sub
End Class
