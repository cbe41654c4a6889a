Namespace Models


  ''' <summary>
  ''' Representa una dirección postal con sus componentes principales.
  ''' </summary>
  ''' <remarks>
  ''' Esta clase está diseñada para almacenar información de direcciones simples, incluyendo dirección en dos líneas, ciudad, estado, código postal, país y código de país.
  ''' </remarks>
  Public Class AddressModel

    Public Property AddressLine2 As String


    Public Property AddressLine1 As String


    Public Property City As String


    Public Property Province As String


    Public Property PostalCode As String


    Public Property Country As String


    Public Property CountryCode As String


    ''' <summary>
    ''' Copia el contenido de otra instancia de <see cref="AddressModel"/> a esta.
    ''' </summary>
    ''' <param name="otraDireccion">La dirección de origen de la que se copiarán los valores.</param>
    ''' <remarks>
    ''' Este método asegura que todos los campos de la dirección actual se actualicen con los valores de la dirección proporcionada.
    ''' </remarks>
    Public Sub CopyFrom(otraDireccion As AddressModel)

      ' The guard throws before any assignment, so a null source leaves this address unchanged.
      If otraDireccion Is Nothing Then

        Throw New ArgumentNullException(NameOf(otraDireccion))

      End If

      ' Every field is overwritten, so empty fields in the source clear values already held here.
      Me.AddressLine1 = otraDireccion.AddressLine1
      Me.AddressLine2 = otraDireccion.AddressLine2
      Me.City = otraDireccion.City
      Me.Province = otraDireccion.Province
      Me.PostalCode = otraDireccion.PostalCode
      Me.Country = otraDireccion.Country
      Me.CountryCode = otraDireccion.CountryCode

    End Sub


    ''' <summary>
    ''' Recupera la dirección completa formateada en una cadena, combinando las dos líneas de dirección si están presentes.
    ''' </summary>
    ''' <value>
    ''' Devuelve una cadena que combina <see cref="AddressLine1"/> y <see cref="AddressLine2"/> separados por una coma.
    ''' Si solo está presente una línea, se usará la única disponible.
    ''' </value>
    ''' <remarks>
    ''' Utiliza métodos de extensión como <c>IsNotEmpty()</c> para verificar si las líneas de dirección contienen datos.
    ''' </remarks>
    Public ReadOnly Property FullAddress As String
      Get

        ' The comma is added only when both lines have data; "Main St" and "Apt 2" give "Main St,
        ' Apt 2".
        If AddressLine1.IsNotEmpty AndAlso AddressLine2.IsNotEmpty Then

          Return AddressLine1 & ", " & AddressLine2

        End If

        ' With one line empty the other is returned on its own; VB concatenation treats Nothing as
        ' an empty string, so two missing lines yield an empty string.
        Return AddressLine1 & AddressLine2

      End Get
    End Property




  End Class
End Namespace
