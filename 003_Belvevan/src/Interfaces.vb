Imports System.Text.Json

''' <summary>
''' ID is read-only, so an update can change an item's content but never which item it is.
''' </summary>
Public Interface IJsonUpdateable
    ReadOnly Property ID As String
    ''' <summary>
    ''' A JsonElement taken from a JsonDocument is only valid until that document is disposed.
    ''' Implementations must copy out the values they keep, not store the element.
    ''' </summary>
    Sub Update(jObject As JsonElement)
End Interface

#Region "-------- Session"

''' <summary>
''' Interface que identifica al usuario por su arquitectura externa,
''' así nos desvinculamos de IAukan las clases que tienen que coger al usuario.
''' </summary>
Public Interface IUserSession
    ReadOnly Property LicenseId As Guid
    ReadOnly Property Email As String
    ReadOnly Property Nombre As String

    ReadOnly Property IP As String
    ReadOnly Property UserAgent As String

    ReadOnly Property TorbetecID As Guid
    ReadOnly Property UserId As Guid
End Interface


''' <summary>
''' Interface para dejar guardado los cambios de sesión según lo devuelva el juego.
''' </summary>
Public Interface ICookie

    ''' <summary>
    ''' days is nullable. Leaving it out passes Nothing rather than 0, so an implementation can
    ''' tell "no duration given" apart from zero days.
    ''' </summary>
    Function SetValue(key As String, value As String, Optional days? As Integer = Nothing) As Task
    Function GetValue(key As String, Optional [def] As String = "") As Task(Of String)
End Interface

Public Interface INotifier

    Sub Notify_Ok(text As String)
    Sub Notify_Error(text As String)
    Sub Notify_Info(text As String)
End Interface

#End Region


Public Interface IRow
    ''' <summary>
    ''' Same members as IDataFechaIA, but writable here, so the holder can assign the ID and the
    ''' date.
    ''' </summary>
    Property ID As Guid
    Property FechaIA As Date
End Interface

Public Interface IDataFechaIA
    ReadOnly Property ID As Guid
    ReadOnly Property FechaIA As Date
End Interface

''' <summary>
''' What a list or a picker shows of an item: its id, its text and its preview image.
''' </summary>
Public Interface IDataBasicInformation
    ReadOnly Property ID As String
    ReadOnly Property Title As String
    ReadOnly Property PreviewIMG As String
    ReadOnly Property PreviewIMGRound As Boolean
End Interface

Public Interface IBelvevanRow
    ReadOnly Property Id As Guid
    ReadOnly Property Label As String
    ReadOnly Property SectionID As Guid
End Interface

Public Interface IMemoryOptimizable
    Sub Optimize()
End Interface

Public Interface IReportRow
    Sub MakeAllStringIntern()
End Interface

''' <summary>
''' Lo implementa una clase si ella contiene un QuestionCodeContainer. En la sección en modo clásico del designer
''' el proceso de seguir campos será diferente si implementa esta interfase.-
''' </summary>
Public Interface IQuestionContainer

    ReadOnly Property VariableList As BelvevanVariablesListDTO

End Interface

''' <summary>
''' Clase master que la heredan todos los informes, estén programados o sean cfg diseñados.
''' </summary>
Public Interface IBelvevanReportBase
    ReadOnly Property ID As Guid

    ''' <summary>
    ''' Los parámetros que marca por defecto el usuario para crear el informe. Lo pasa el format en el momento de generar.
    ''' Lo puede leer el autor del informe programado.-
    ''' </summary>
    Property DefaultParameters As ReportRequestParameters

    ''' <summary>
    ''' Acción para todos los formatos que guarda como configuración de defecto el estado actual.
    ''' </summary>
    Sub SaveCurrentConfigurationAsDefault()

    ''' <summary>
    ''' Carga la configuración de defecto.
    ''' </summary>
    Sub LoadDefaultConfiguration()

    ''' <summary>
    ''' Cuando se va a cargar un fichero de configuración, se llama a esta función antes
    ''' de pasarle la configuración. Su objetivo es que cada componente se pueda serializar a una clase
    ''' y luego esta clase pasarsela a .Load desde ByteArray.-
    ''' Ojo: cuando se llama a esta función no ha nada cargado aún. Los filtros etc están a cero todavía.
    ''' </summary>
    ''' <param name="cfg"></param>
    Sub ApplyLoadingConfiguration(cfg As LoadDataReportC)


End Interface

Public Interface IToJsonSerializable
    Function ToJSON() As JsonStringBuilderC
End Interface

#Region "writing operations notificator"

Public Interface IWriteOperationNotifier
    Sub NotifyEnqueued(x As WriteOperation)
    Sub NotifyChanged(x As WriteOperation)

End Interface

#End Region
