' Builds an annotation from a JSON element using the shared JSON reader helpers. Both constructors
' create the two attachment lists before anything else, because Update never creates them and only
' appends to them. Update reads the scalar fields and the author first, then adds one DTO for each
' element of the "adjuntoarchivos" and "adjuntoregistros" arrays. Calling Update again on the same
' instance adds to whatever the lists already hold.
Imports System.Text.Json

Public Class BelvevanAnnotationDTO
    Implements IJsonUpdateable

    Public Property ID() As Guid
    Public Property Text() As String
    Public Property Autor() As BelvevanBasicRowInfoDTO
    Public Property AnnotationDate() As Date
    Public Property AttachedFiles() As List(Of BelvevanFileDTO)
    Public Property AttachedRows() As List(Of BelvevanBasicRowInfoDTO)
    Public Property InComments() As Boolean
    Public Property InFiles() As Boolean
    Public Property InPublicGallery() As Boolean
    Public Property Posicion() As String

    ''' <summary>
    ''' Exposes the Guid ID as a string through the STR extension, so IJsonUpdateable callers can
    ''' match entries by text.
    ''' </summary>
    Private ReadOnly Property IJsonUpdateable_ID As String Implements IJsonUpdateable.ID
        Get
            Return ID.STR
        End Get
    End Property

    Public Sub New()
        Me.AttachedFiles = New List(Of BelvevanFileDTO)
        Me.AttachedRows = New List(Of BelvevanBasicRowInfoDTO)
    End Sub
    ''' <summary>
    ''' Empties both lists but keeps them as objects, so code that enumerates them afterwards sees
    ''' zero items and does not meet Nothing.
    ''' </summary>
    Friend Sub Dispose()
        Me.AttachedFiles?.Clear()
        Me.AttachedRows?.Clear()
    End Sub
    Public Sub New(jObject As JsonElement)
        Me.AttachedFiles = New List(Of BelvevanFileDTO)
        Me.AttachedRows = New List(Of BelvevanBasicRowInfoDTO)
        Update(jObject)
    End Sub

    Public Sub Update(jObject As JsonElement) Implements IJsonUpdateable.Update
        ID = jObject.ReadGuid("id")
        Text = jObject.ReadSTR("texto", "")

        ' The author is built even when "autor" is missing, from whatever ReadProperty returns in
        ' that case.
        Autor = New BelvevanBasicRowInfoDTO(jObject.ReadProperty("autor"))
        AnnotationDate = jObject.ReadSTR("fecha", "").ToDateDesdeMySQL_utc
        InComments = jObject.ReadBool("encomentarios")
        InFiles = jObject.ReadBool("endocumentos")
        InPublicGallery = jObject.ReadBool("engaleria")
        Posicion = jObject.ReadSTR("posicion", "")

        Dim attachedFilesObj As JsonElement = jObject.ReadProperty("adjuntoarchivos")

        Dim attachedRowsObj As JsonElement = jObject.ReadProperty("adjuntoregistros")

        ' Missing, null or empty arrays leave the list unchanged.
        If attachedFilesObj.IsNotNull AndAlso attachedFilesObj.GetArrayLength > 0 Then
            For Each i In attachedFilesObj.EnumerateArray()
                AttachedFiles.Add(New BelvevanFileDTO(i))
            Next
        End If

        If attachedRowsObj.IsNotNull AndAlso attachedRowsObj.GetArrayLength > 0 Then
            For Each i In attachedRowsObj.EnumerateArray()
                AttachedRows.Add(New BelvevanBasicRowInfoDTO(i))
            Next
        End If
    End Sub
End Class
