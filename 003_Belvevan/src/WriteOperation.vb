' Represents one write request: a main row and optional line rows of string key/value pairs, plus
' gallery, file and comment lists, which ToJSON turns into a single JSON object together with the
' token. State moves between Pending, Initialized, Running, Successful and Failed through the
' set…State methods. Each of these stamps the UTC time, raises StatusChanged and forwards to an
' optional notifier. Successful and Failed also complete an internal TaskCompletionSource, so
' awaiting Wait resumes only after one of those states is reached. EnsureSuccess then turns a
' failure or a missing result into an exception, and TokenCRC hashes the row contents.
Imports System.Text.Json


Public Class WriteOperation
    Implements IToJsonSerializable

    Public belvevanClient As BelvevanClientC
    Public Tag As String

    Public DeleteMode As Boolean
    Public ___DatoBase As BelvevanRowBase
    Public Token As Guid

    ''' <summary>
    ''' Emitted unchanged by ToJSON, each under the JSON member that shares its name.
    ''' </summary>
    Friend belvevan_listador_galeria As List(Of JsonStringBuilderC)
    Friend belvevan_listador_archivos As List(Of JsonStringBuilderC)
    Friend belvevan_listador_comentarios As List(Of JsonStringBuilderC)

    ''' <summary>
    ''' Dictionary.Add throws on a repeated key, so each column may be added once; the id
    ''' constructors put "id" here first.
    ''' </summary>
    Public DataMainRow As New Dictionary(Of String, String)
    Public DataListRows As New List(Of Dictionary(Of String, String))

    ''' <summary>
    ''' Emitted as belvevan_documentodinamico in ToJSON.
    ''' </summary>
    Public RunDynamicDocumentIfIsSucessID As String

    Private writeNotifier As IWriteOperationNotifier

    Public Delegate Sub StatusChangedEventHandler()
    Public Event StatusChanged As StatusChangedEventHandler

    Public CreationDate As Date
    Public AutorIp As String
    Public AutorUserAgent As String
    Public AutorEntiyId As Guid
    Public AutorDinazorSessionId As Guid

    Public WriteOperationResult As WriteOperationResult

    Public OperationHash As String

    Public State As WriteOperationStatus = WriteOperationStatus.Pending
    Public StateDescription As String
    Public StateDate As Date
    ''' <summary>
    ''' Completed at most once, with this instance, by Finalizeasyncoperation from the success or
    ''' error setters; it is never faulted or cancelled here.
    ''' </summary>
    Private tcs As New TaskCompletionSource(Of WriteOperation)


    Public Sub EnsureSuccess()

        ' A failure with a description is reported before the result check, so an operation built
        ' with the error constructor, which has no result, throws its own message; a Failed state
        ' with an empty description falls through to the missing-result exception.
        If Me.State = WriteOperationStatus.Failed AndAlso Me.StateDescription <> "" Then
            Throw New Exception(Me.StateDescription)
        End If

        If Me.WriteOperationResult Is Nothing Then
            Throw New Exception("No se ha ejecutado la operación.")
        End If

        Me.WriteOperationResult.EnsureSuccess()

    End Sub


    Public Function TokenCRC() As String

        Dim buff As New List(Of String)

        ' Keys and values are joined separately, e.g. {id:"5", name:"a"} gives "id~name|5~a", so
        ' the hash depends on the order in which the pairs enumerate.
        buff.Add(String.Join("~", Me.DataMainRow.Keys) & "|" & String.Join("~", Me.DataMainRow.Values))

        If Me.DataListRows IsNot Nothing AndAlso Me.DataListRows.Count > 0 Then
            For Each _row In Me.DataListRows
                buff.Add(String.Join("~", _row.Keys) & "|" & String.Join("~", _row.Values))
            Next
        End If

        ' The main row and each line row are joined with "<|%|>", and the UTF-8 bytes of that text
        ' are hashed by extensions.ToSHA1.
        Return extensions.ToSHA1(System.Text.Encoding.UTF8.GetBytes(String.Join("<|%|>", buff)))

    End Function

    ' ============================================================
    ' Serialización JSON
    ' ============================================================

    Public Function ToJSON() As JsonStringBuilderC Implements IToJsonSerializable.ToJSON

        Dim jsonSB As New JsonStringBuilderC

        jsonSB.Add("{")
        For Each pair As KeyValuePair(Of String, String) In Me.DataMainRow

            jsonSB.Add(pair.Key, pair.Value)

        Next
        jsonSB.Add("}")


        ' Stays empty when there are no line rows, and is still passed under
        ' belvevan_lista_datos.
        Dim listaArray As New List(Of JsonStringBuilderC)
        If Me.DataListRows IsNot Nothing AndAlso Me.DataListRows.Count > 0 Then


            Dim json_t As JsonStringBuilderC
            ' Each line row becomes its own object in listaArray, in list order.
            For Each row In Me.DataListRows

                json_t = New JsonStringBuilderC
                json_t.Add("{")

                For Each pair As KeyValuePair(Of String, String) In row

                    json_t.Add(pair.Key, pair.Value)

                Next

                json_t.Add("}")
                listaArray.Add(json_t)

            Next

        End If


        Dim json_res As New JsonStringBuilderC


        json_res.Add("{")

        ' The token goes first, followed by the main row object and the line-row array.
        json_res.Add("token", Me.Token.STR)

        json_res.Add("belvevan_listador_datos", jsonSB)

        json_res.Add("belvevan_lista_datos", listaArray)

        json_res.Add("belvevan_listador_galeria", Me.belvevan_listador_galeria)
        json_res.Add("belvevan_listador_archivos", Me.belvevan_listador_archivos)
        json_res.Add("belvevan_listador_comentarios", Me.belvevan_listador_comentarios)

        'Añadir si hay que ejecutar un documento dinámico si se ha efectuado la operación.
        json_res.Add("belvevan_documentodinamico", Me.RunDynamicDocumentIfIsSucessID)

        json_res.Add("}")

        Return json_res

    End Function

    ' ============================================================
    ' Constructores
    ' ============================================================

    ''' <summary>
    ''' Crea una operación de escritura vacía y sin título.
    ''' </summary>
    Public Sub New()
        ' La tcs se inicializa en el campo, no se necesita hacer nada más.
    End Sub

    ''' <summary>
    ''' Crea una operación de escritura con un identificador dado.
    ''' </summary>
    Public Sub New(ByVal id As String, Optional ByVal values As Dictionary(Of String, String) = Nothing)

        ' A Nothing id becomes "", so the main row always contains an "id" key.
        If id Is Nothing Then
            id = ""
        End If

        Me.DataMainRow.Add("id", id)

        If values IsNot Nothing AndAlso values.Count > 0 Then

            For Each dato As KeyValuePair(Of String, String) In values


                ' An "id" entry in values is skipped, so the explicit id wins and Add cannot hit a
                ' duplicate key.
                If dato.Key <> "id" Then
                    Me.DataMainRow.Add(dato.Key, dato.Value)
                End If

            Next

        End If
    End Sub

    Public Sub New(ByVal idx As Guid, Optional ByVal values As Dictionary(Of String, String) = Nothing)
        ' Converts the Guid with the STR extension and delegates to the string overload.
        Me.New(idx.STR, values)
    End Sub

    ' ============================================================
    ' Notificaciones y estados
    ' ============================================================

    ''' <summary>
    ''' Asocia un notificador de cambios de estado.
    ''' </summary>
    Public Sub SetNotifier(ByVal writeNotifier As IWriteOperationNotifier)
        ' Unlike the notifier constructors, this only swaps the notifier and does not call
        ' NotifyEnqueued.
        Me.writeNotifier = writeNotifier
    End Sub

    ''' <summary>
    ''' Crea una operación marcada como error desde el principio.
    ''' </summary>
    Public Sub New(ByVal writeNotifier As IWriteOperationNotifier, ByVal _unerror As String)

        Me.writeNotifier = writeNotifier

        CreationDate = DateTime.UtcNow

        ' setErrorState runs before NotifyEnqueued, so the notifier first receives NotifyChanged
        ' for the Failed state, and Wait is already complete when construction ends.
        setErrorState(_unerror)

        If Me.writeNotifier IsNot Nothing Then
            Me.writeNotifier.NotifyEnqueued(Me)
        End If


    End Sub

    Public Sub New(ByVal writeNotifier As IWriteOperationNotifier)

        Me.writeNotifier = writeNotifier

        ' Only the two notifier constructors set CreationDate; the other constructors leave it at
        ' the default Date.
        CreationDate = DateTime.UtcNow

        If Me.writeNotifier IsNot Nothing Then
            Me.writeNotifier.NotifyEnqueued(Me)
        End If

    End Sub

    ' ============================================================
    ' Propiedades de estado derivadas
    ' ============================================================

    ''' <summary>
    ''' Indica si la operación ha finalizado ya sea con exito o error.
    ''' En este estado, es imposible volver a lanzar la operación.
    '''
    ''' Se necesita crear una nueva operación de escruitura de datos con
    ''' los mismos datos y lanzarla de nuevo.
    ''' </summary>
    Public ReadOnly Property IsCompleted As Boolean
        Get
            ' Pending, Initialized and Running all count as not completed.
            Return Me.State = WriteOperationStatus.Failed OrElse
                   Me.State = WriteOperationStatus.Successful
        End Get
    End Property

    Public ReadOnly Property Ocupado As Boolean
        Get
            Return Me.State = WriteOperationStatus.Running
        End Get
    End Property

    Public Sub setErrorState(ByVal Descripcion As String)
        Me.State = WriteOperationStatus.Failed
        Me.StateDescription = Descripcion
        Me.StateDate = DateTime.UtcNow

        ' Handlers and task completion run before the notifier is called; TaskCompletionSource
        ' continuations may run synchronously inside TrySetResult.
        RaiseEvent StatusChanged()
        Finalizeasyncoperation()

        If Me.writeNotifier IsNot Nothing Then
            Try
                ' Notifier exceptions are swallowed, so the new state stands even if notification
                ' fails.
                Me.writeNotifier.NotifyChanged(Me)
            Catch
            End Try
        End If

    End Sub

    Public Sub setInitializedState(Optional ByVal Descripcion As String = "")
        ' Initialized and Running leave the Wait task pending.
        Me.State = WriteOperationStatus.Initialized
        Me.StateDescription = Descripcion
        Me.StateDate = DateTime.UtcNow

        RaiseEvent StatusChanged()

        If Me.writeNotifier IsNot Nothing Then
            Try
                Me.writeNotifier.NotifyChanged(Me)
            Catch
            End Try
        End If
    End Sub

    Public Sub setSuccessfulState(Optional ByVal Descripcion As String = "")
        Me.State = WriteOperationStatus.Successful
        Me.StateDescription = Descripcion
        Me.StateDate = DateTime.UtcNow

        RaiseEvent StatusChanged()
        ' A second terminal call still updates State, but the task keeps its first completion
        ' because TrySetResult ignores later calls.
        Finalizeasyncoperation()

        If Me.writeNotifier IsNot Nothing Then
            Try
                Me.writeNotifier.NotifyChanged(Me)
            Catch
            End Try
        End If
    End Sub

    Public Sub setRunningState(Optional ByVal Descripcion As String = "")

        Me.State = WriteOperationStatus.Running
        Me.StateDescription = Descripcion
        Me.StateDate = DateTime.UtcNow

        RaiseEvent StatusChanged()

        If Me.writeNotifier IsNot Nothing Then
            Try
                Me.writeNotifier.NotifyChanged(Me)
            Catch
            End Try
        End If
    End Sub

    ' ============================================================
    ' Coordinación asíncrona
    ' ============================================================

    Private Sub Finalizeasyncoperation()
        ' TrySetResult es idempotente: si ya estaba completada, no hace nada
        ' y evita lanzar una excepción al llamador.
        tcs.TrySetResult(Me)
    End Sub

    ''' <summary>
    ''' Every caller gets the same task, which completes with this instance on the first Successful
    ''' or Failed transition.
    ''' </summary>
    Public Function Wait() As Task
        Return tcs.Task
    End Function

End Class
