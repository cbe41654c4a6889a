''' <summary>
''' Informacion de un modelo de objeto del ERP
''' </summary>
Public Class BelvevanBasicRowInfoDTO
    Implements IBelvevanRow

    ''' <summary>
    ''' Identifiers are kept as the strings read from JSON. The Guid forms are converted again on
    ''' every access through IBelvevanRow.
    ''' </summary>
    Public Property ID As String

    Public Property Name As String

    Public Property ImageId As String

    Public Property SectionId As String

    ''' <summary>
    ''' Vinculo a operacion del dashboard con tipo de elemento
    ''' </summary>
    Public Property IconoRole As RoleFieldE

    ''' <summary>
    ''' Valor en hexadecimal ARGB
    ''' </summary>
    Public Property IconoValue As Integer

#Region "Interfaces"
    ''' <inheritdoc />
    Private ReadOnly Property BelvevanRow_Id As Guid Implements IBelvevanRow.Id
        Get
            Return extensions.ToGUID(Me.ID)
        End Get
    End Property

    ''' <inheritdoc />
    Public ReadOnly Property Label As String Implements IBelvevanRow.Label
        Get
            Return Me.Name
        End Get
    End Property

    ''' <inheritdoc />
    Private ReadOnly Property BelvevanRow_SectionID As Guid Implements IBelvevanRow.SectionID
        Get
            Return extensions.ToGUID(Me.SectionId)
        End Get
    End Property

    ''' <summary>
    ''' This is not bound to IBelvevanRow, and ToBelvevanDynamicRowDTO converts ImageId on its own.
    ''' </summary>
    Private ReadOnly Property BelvevanRow_ImageId As Guid
        Get
            Return extensions.ToGUID(Me.ImageId)
        End Get
    End Property
#End Region

#Region "Funciones Publicas"
    Public Function ToBelvevanDynamicRowDTO() As BelvevanDynamicRowDTO
        Dim rowInfo As New Dictionary(Of String, Object)
        rowInfo.Add("nombre", Me.Name)
        rowInfo.Add("plantillapid", STR(Me.SectionId))
        ' ID is added as the raw string, not converted to a Guid.
        rowInfo.Add("id", Me.ID)

        Return New BelvevanDynamicRowDTO(rowInfo, Nothing, extensions.ToGUID(Me.ImageId))
    End Function

    ''' <summary>
    ''' Reduce la informacion en memoria haciendo cache de los textos
    ''' </summary>
    Public Sub Optimizar()
        ' String.Intern rejects Nothing, so each value goes through STR before being interned.
        Me.ID = String.Intern(STR(Me.ID))
        Me.Name = String.Intern(STR(Me.Name))
        Me.ImageId = String.Intern(STR(Me.ImageId))
        Me.SectionId = String.Intern(STR(Me.SectionId))

    End Sub
#End Region

#Region "Constructores"

    Public Sub New(jObject As Text.Json.JsonElement)
        ' A null element leaves the strings as Nothing and IconoRole and IconoValue as 0.
        If Not EsNulo(jObject) Then
            Me.ID = ReadSTR(jObject, "id", "")
            Me.Name = ReadSTR(jObject, "nombre", "")
            Me.ImageId = ReadSTR(jObject, "imagenid", "")
            Me.SectionId = ReadSTR(jObject, "seccionid", "")
            ' The cast does not check the number against the RoleFieldE members, so unknown roles
            ' are kept as plain numbers.
            Me.IconoRole = CType(INT(ReadSTR(jObject, "iconorol", ""), 0), RoleFieldE)
            Me.IconoValue = INT(ReadSTR(jObject, "iconovalor", ""), 0)
        End If
    End Sub

    Public Sub New()

    End Sub
#End Region

End Class
