' Interprets the result of a write operation: per-row results keyed by token, counts of new,
' updated and optimized rows, and phase timings. UserError merges row errors and HTTP failure into
' one message, which IsSuccess and EnsureSuccess build on. RowData and CPPU group a main row's
' values with field settings into per-tab ControlField lists, whose visible fields give each tab's
' extent.
Imports System.Text.Json


Public Class WriteOperationResponse
    Inherits HttpResponseBase

    Public UserSession As BelvevanUserSessionDTO
    ''' <summary>
    ''' Keyed by each result's TokenID; Dictionary.Add throws if two results in the payload share a
    ''' token.
    ''' </summary>
    Public Results As New Dictionary(Of Guid, WriteOperationResult)
    Public Cantidad_NuevosEnSeccionPrincipal As Integer
    Public Cantidad_ActualizadosEnSeccionPrincipal As Integer
    Public Cantidad_NuevosEnLista As Integer
    Public Cantidad_ActualizadosEnLista As Integer
    Public Cantidad_Optimizados As Integer
    Public TiempoPrepararImportacion As Integer
    Public TiempoEjecutar As Integer
    Public TiempoCommit As Integer
    Public SeHaEjecutadorIndividual As Boolean
    Public ExistenErrores As Boolean

    Public Property CorrelationIDLog As String

    ''' <summary>
    ''' Sum of the three phase times, e.g. 120 + 300 + 40 = 460, in whatever unit the server sends.
    ''' </summary>
    Public ReadOnly Property TiempoTotal As Integer
        Get
            Return TiempoPrepararImportacion + TiempoEjecutar + TiempoCommit
        End Get
    End Property

    ''' <summary>
    ''' Throws with the same text UserError returns, so any row error or failed response becomes an
    ''' exception.
    ''' </summary>
    Public Sub EnsureSuccess()
        If UserError <> "" Then
            Throw New Exception(UserError)
        End If
    End Sub

    Public ReadOnly Property IsSuccess As Boolean
        Get
            Return UserError.IsEmpty
        End Get
    End Property

    ''' <summary>
    ''' Checks in order: no underlying response, then row errors, then HTTP status, so row errors
    ''' win even on an Ok response. Errors "A" and "B" give "No ha podido procesarse correctamente:
    ''' A, B". On failure the first error notice is preferred over the description; an empty string
    ''' means success.
    ''' </summary>
    Public ReadOnly Property UserError As String
        Get
            If httpResponseGeneric Is Nothing Then
                Return "No se ha identificado el estado."
            End If

            If Results.IsNotEmpty Then
                Dim errores = Results.Values.Where(Function(e) e.AError.IsNotEmpty).Select(Function(e) e.AError)
                If errores.HasContent Then
                    Return "No ha podido procesarse correctamente: " & String.Join(", ", errores)
                End If
            End If

            If httpResponseGeneric.Ok = False Then
                If httpResponseGeneric.ErrorNotices.IsEmpty = False Then
                    Return httpResponseGeneric.ErrorNotices(0)
                Else
                    Return "No ha podido procesarse correctamente: " & httpResponseGeneric.Description
                End If
            Else
                Return ""
            End If
        End Get
    End Property

    Sub New(Obj As HttpResponseGeneric)
        MyBase.New(Obj)

        ' Counters default to 0 and the flag to False when their keys are missing.
        If Obj.IsNull = False AndAlso Obj.Obj_Respuesta_PN.EsNulo = False Then
            Dim payload = Obj.Obj_Respuesta_PN
            Dim resultados = payload.ReadProperty("resultado")
            If resultados.IsNotNull AndAlso resultados.GetArrayLength > 0 Then
                For Each r In resultados.EnumerateArray
                    ' Null array entries are skipped rather than turned into empty results.
                    If r.IsNotNull Then
                        Dim resultado As New WriteOperationResult(r)
                        Results.Add(resultado.TokenID, resultado)
                    End If
                Next
            End If
            Cantidad_NuevosEnSeccionPrincipal = payload.ReadINT("nuevosprincipal", 0)
            Cantidad_ActualizadosEnSeccionPrincipal = payload.ReadINT("actualizadosprincipal", 0)
            Cantidad_NuevosEnLista = payload.ReadINT("nuevoslista", 0)
            Cantidad_ActualizadosEnLista = payload.ReadINT("actualizadoslista", 0)
            Cantidad_Optimizados = payload.ReadINT("optimizados", 0)
            TiempoPrepararImportacion = payload.ReadINT("tiempopreparacion", 0)
            TiempoEjecutar = payload.ReadINT("tiempoejecucion", 0)
            TiempoCommit = payload.ReadINT("tiempocommit", 0)
            SeHaEjecutadorIndividual = payload.ReadBool("ejcutadoindividualmente")
            payload = Nothing
            Obj.Dispose()
        End If
    End Sub

End Class


''' <summary>
''' One row's outcome from a write. It counts as successful exactly when AError is empty, and a
''' Nothing error also passes, since VB compares Nothing equal to an empty string.
''' </summary>
Public Class WriteOperationResult

    Public Sub EnsureSuccess()
        If AError <> "" Then
            Throw New Exception(AError)
        End If
    End Sub

    Public Function IsSuccess() As Boolean
        If AError <> "" Then
            Return False
        Else
            Return True
        End If
    End Function

    Public Property SectionID As Guid
    Public Property AError As String
    Public Property Description As String
    Public Property DynamicDocumentResult As String
    Public Property Optimized As Boolean
    Public Property RowID As Guid
    Public Property TokenID As Guid
    Public Property Confirmed As Boolean
    Public Property IsAdded As Boolean
    Public Property DateResult As DateTime

    Sub New()
        DateResult = DateTime.UtcNow
    End Sub

    Sub New(x As JsonElement)
        ' DateResult is the UTC time this object was created, not a time from the payload.
        DateResult = DateTime.UtcNow
        AError = x.ReadSTR("unerror", "")
        IsAdded = x.ReadBool("nuevo")
        Confirmed = x.ReadBool("confirmado")
        Optimized = x.ReadBool("optimizado")
        SectionID = x.ReadGuid("seccionid")
        TokenID = x.ReadGuid("token")
        RowID = x.ReadGuid("id")
        DynamicDocumentResult = x.ReadSTR("docdinamico", "")
    End Sub

End Class


''' <summary>
''' Holds a main row's field values and its list rows together with the field settings for each,
''' plus annotation lists.
''' </summary>
Public Class RowData

    Public Sub New(mainRow As Dictionary(Of String, String), listrows As List(Of Dictionary(Of String, String)))
        Me.MainRow = mainRow
        Me.ListRows = listrows
    End Sub
    ''' <summary>
    ''' Initializers run before the constructor body, so the passed collections replace these
    ''' defaults, and passing Nothing leaves the field Nothing.
    ''' </summary>
    Public MainRow As New Dictionary(Of String, String)
    Public ListRows As New List(Of Dictionary(Of String, String))

    Public AnnotationsFiles As List(Of BelvevanAnnotationDTO) ' aqui sera el path al archvio para asignarlo, mostrar una lista o descargar
    Public AnnotationsComments As List(Of BelvevanAnnotationDTO)


    Public AnnotationsPublicGallery As List(Of BelvevanAnnotationDTO)
    Public AnnotationsFilesIdInPublicGallery As List(Of String)

    Public MainRowFields As New Dictionary(Of String, BelvevanFieldDTO) ' nombre del campo y parametrizacion del campo
    Public ListRowsFields As New Dictionary(Of String, BelvevanFieldDTO) ' nombre del campo y parametrizacion del campo

    ''' <summary>
    ''' Builds a CPPU in three passes: one empty list per tab, in TabOrder order; then a blank
    ''' control for each virtual field; then a control for each main-row value that has a matching
    ''' field setting.
    ''' </summary>
    Public Function CreateMainRowCPPU() As CPPU
        Dim r As New CPPU

        ' creación de las entradas
        For Each i In MainRowFields.Values.OrderBy(Of Integer)(Function(c) c.TabOrder)
            If r.Controls.ContainsKey(i.Tab) = False Then
                r.Controls.Add(i.Tab, New List(Of ControlField))
            End If
        Next

        ' agrego los campos virtuales
        For Each field In MainRowFields
            If field.Value.Format = FieldFormatE.virtual Then
                ' si es virtual se crea un control field, si es un campo de la tabla se lo salto...
                ' Creo los controlField de los campos virtuales

                r.Controls.AddM(field.Value.Tab, New ControlField(field.Value, "", ""))

            End If
        Next

        ' agrego los campos reales (los que llegan en mainrow)
        For Each pair In MainRow
            ' Keys with no entry in MainRowFields produce no control.
            Dim f = MainRowFields.GetM(pair.Key)

            If f IsNot Nothing Then

                ' Display text is looked up under the key plus ".nombre", e.g. "cliente" reads
                ' "cliente.nombre".
                Dim vt = MainRow.GetM(pair.Key & ".nombre")
                r.Controls.AddM(f.Tab, New ControlField(f, pair.Value, vt))
            End If
        Next

        ' KV holds the same dictionary as MainRow, not a copy.
        r.KV = MainRow
        Return r
    End Function


End Class

''' <summary>
''' Holds a panel's controls grouped by tab name, plus the row's key-value pairs.
''' </summary>
Public Class CPPU
    ' clase para CreatePanelsPerTab
    Public Controls As New Dictionary(Of String, List(Of ControlField))
    Public KV As New Dictionary(Of String, String)

    ''' <summary>
    ''' Obtiene el ultimo X + Ancho de todos los campos visibles
    ''' </summary>
    Public Function TabWidth(TAB As String) As Integer
        ' A tab with no visible fields gives 0; otherwise the largest X + Width, e.g. fields at
        ' X=10,W=100 and X=150,W=50 give 200.
        Dim lcf = Me.Controls.GetM(TAB)
        Dim Width As Integer

        If lcf.HasContent Then
            For Each f In lcf
                If f.Field.isFieldVisible Then
                    Width = Width.Max(f.Field.Width + f.Field.X)
                End If
            Next
        End If

        Return Width
    End Function


    ''' <summary>
    ''' Obtiene el ultimo Y + Alto de todos los campos visibles
    ''' </summary>
    Public Function TabHeight(TAB As String) As Integer
        ' Same as TabWidth on the vertical axis: the largest Y + Height, e.g. Y=0,H=20 and
        ' Y=30,H=25 give 55.
        Dim lcf = Me.Controls.GetM(TAB)
        Dim Height As Integer

        If lcf.HasContent Then
            For Each f In lcf
                If f.Field.isFieldVisible Then
                    Height = Height.Max(f.Field.Height + f.Field.Y)
                End If
            Next
        End If

        Return Height
    End Function

End Class


''' <summary>
''' Pairs one field setting with its raw value and display text; virtual fields get empty strings
''' for both.
''' </summary>
Public Class ControlField
    ' clase temporal para el procesamiento del datarow en CreatePanelsPerTab
    Public Property Field As BelvevanFieldDTO
    Public Property Value As String
    Public Property ValueText As String
    Sub New()
    End Sub
    Sub New(field As BelvevanFieldDTO, value As String, valueText As String)
        Me.Field = field
        Me.Value = value
        Me.ValueText = valueText
    End Sub
End Class
