''' <summary>
''' Datos de un municipio español oficial (INE/DGT).
''' Componentes del código INE de 7 dígitos:
'''   - CodigoProvincia: 2 dígitos (ej. "33" Asturias)
'''   - CodigoMunicipio: 3 dígitos (ej. "009" Oviedo)
'''   - DigitoControl:   2 dígitos (column DC en CSV)
''' El código INE compuesto (5 dígitos) se obtiene con <see cref="CodigoINE"/>
''' y con DC (7 dígitos) con <see cref="CodigoINEConDC"/>.
''' </summary>
Public Class MunicipioData
    Public ReadOnly CodigoProvincia As String
    Public ReadOnly CodigoMunicipio As String
    Public ReadOnly DigitoControl As String
    Public ReadOnly Nombre As String

    ''' <summary>Código INE unívoco de 5 dígitos: provincia + municipio.</summary>
    Public ReadOnly Property CodigoINE As String
        Get
            ' Plain concatenation with no padding: "33" and "009" give "33009". A shorter part
            ' gives a shorter code, which then never matches a 5-digit lookup.
            Return CodigoProvincia & CodigoMunicipio
        End Get
    End Property

    ''' <summary>Código INE completo de 7 dígitos (provincia + municipio + DC).</summary>
    Public ReadOnly Property CodigoINEConDC As String
        Get
            ' Same as above with the control digits appended, so it is 7 characters only when each
            ' part has its full width.
            Return CodigoProvincia & CodigoMunicipio & DigitoControl
        End Get
    End Property

    Public Sub New(codigoProvincia As String, codigoMunicipio As String, digitoControl As String, nombre As String)
        Me.CodigoProvincia = codigoProvincia
        Me.CodigoMunicipio = codigoMunicipio
        Me.DigitoControl = digitoControl
        Me.Nombre = nombre
    End Sub
End Class
