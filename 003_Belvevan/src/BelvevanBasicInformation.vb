''' <summary>
''' Es una clase generica que permite informar datos basicos para su selecion.
''' </summary>
Public Class BelvevanBasicInformation
    Implements IBelvevanRow

    Public IconId As Guid

    ''' <summary>
    ''' Utilizase en combos bindeados con algunos tipos de campos dinamicos.
    ''' <para>Esta propiedad solo se asigna si el id ( <see cref="IBelvevanRow.Id"/> ) es vacio</para>
    ''' </summary>
    Public Property DynamicSelector As String

    ''' <summary>
    ''' Identificador principal de registro
    ''' </summary>
    Public Property Id As Guid Implements IBelvevanRow.Id

    ''' <summary>
    ''' Titulo del registro
    ''' </summary>
    Public Property Title As String

    Public ReadOnly Property ImageId As Guid
        Get
            ' This always returns Guid.Empty. The image passed to the constructors is stored in
            ' IconId instead.
            Return Guid.Empty
        End Get
    End Property
    ''' <summary>
    ''' Etiqueta a mostrar
    ''' </summary>
    Public ReadOnly Property Label As String Implements IBelvevanRow.Label
        Get
            Return Me.Title
        End Get
    End Property

    ''' <summary>
    ''' Identificador del tipo objeto que representa ( <see cref="IBelvevanRow.SectionID"/> ).
    ''' <para>Utilizase para saber que tipo de objeto representa y asi poder agruparlos en la interface de la aplicacion</para>
    ''' </summary>
    Public Property SectionID As Guid Implements IBelvevanRow.SectionID

    Public Function ToBelvevanDynamicRowDTO() As BelvevanDynamicRowDTO
        Dim rowInfo As New Dictionary(Of String, Object)
        rowInfo.Add("nombre", Me.Title)
        ' SectionID goes through STR, while Id is added as a Guid value rather than as text.
        rowInfo.Add("plantillapid", STR(Me.SectionID))
        rowInfo.Add("id", Me.Id)

        Return New BelvevanDynamicRowDTO(rowInfo, Nothing)
    End Function

    ''' <summary>
    ''' Da formato al identificador para que sea aceptado como un valor para clave perimaria en las tabla belvevan
    ''' <para>NO ALTERAR FORMA</para> 
    ''' </summary>
    Public Function ToWriteOperationValue() As String
        Dim R As String
        ' Id takes precedence whenever it is not empty, so DynamicSelector is only returned for an
        ' empty Id and may then be Nothing. Keep the output shape, because it is written as a
        ' primary key value.
        If Id <> Guid.Empty Then
            R = Id.ToString()
        Else
            R = Me.DynamicSelector
        End If
        Return R
    End Function

    ''' <summary>
    ''' Establece la propiedad <see cref="DynamicSelector"/>
    ''' </summary>
    Public Sub SetDynamicSelector(Field As String, Value As String)
        ' Example: Field "codigo" and Value "7" give "[codigo=7]". Both parts are inserted as
        ' given, so brackets or "=" inside them end up in the selector.
        Me.DynamicSelector = $"[{Field}={Value}]"
    End Sub

#Region "Contructores"
    ''' <summary>
    ''' Constructor basico para poder ser instanciado por los manejadores JSON
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Returns Title so that bound lists show the title; the result is Nothing when no title was
    ''' set.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Me.Title
    End Function

    ''' <summary>
    ''' Genera un nuevo orbjeto dejando asignado esos valores
    ''' </summary>
    ''' <param name="id">identificador principal de registro</param>
    ''' <param name="title">Titulo del registro</param>
    Public Sub New(id As Guid, title As String)
        Me.Id = id
        Me.Title = title
    End Sub

    ''' <summary>
    ''' Genera un nuevo orbjeto dejando asignado esos valores
    ''' </summary>
    ''' <param name="id">identificador principal de registro</param>
    ''' <param name="title">Titulo del registro</param>
    Public Sub New(id As String, title As String)
        Me.Id = extensions.ToGUID(id)
        Me.Title = title
    End Sub

    ''' <summary>
    ''' Constructor que dejar precargados los datos de la clase segunt parametros pasados
    ''' </summary>
    Public Sub New(id As String, title As String, seccionid As String, previaid As String)
        Me.Id = extensions.ToGUID(id)
        Me.Title = title
        Me.SectionID = extensions.ToGUID(seccionid)
        Me.IconId = extensions.ToGUID(previaid)
    End Sub

    ''' <summary>
    ''' Constructor que dejar precargados los datos de la clase segunt parametros pasados
    ''' </summary>
    Public Sub New(id As Guid, title As String, seccionid As String, previaid As String)
        Me.Id = id
        Me.Title = title
        Me.SectionID = extensions.ToGUID(seccionid)
        Me.IconId = extensions.ToGUID(previaid)
    End Sub

    ''' <summary>
    ''' A Nothing row leaves every field at its default: empty Guids and a Title of Nothing.
    ''' </summary>
    Public Sub New(rowBase As BelvevanRowBase)
        If (rowBase IsNot Nothing) Then
            Me.Id = rowBase.Base__ID
            Me.Title = rowBase.Base__Label
            Me.IconId = rowBase.Base__ImageId
            Me.SectionID = rowBase.Base__SectionId
        End If
    End Sub

    ''' <summary>
    ''' This constructor never assigns IconId, so it stays Guid.Empty.
    ''' </summary>
    Public Sub New(belvevanRow As IBelvevanRow)
        If (belvevanRow IsNot Nothing) Then
            Me.Id = belvevanRow.Id
            Me.Title = belvevanRow.Label
            Me.SectionID = belvevanRow.SectionID
        End If

    End Sub
#End Region
End Class
