''' <summary>
''' Base for editable forms built on WriteOperation. Iniciar_Async runs the subclass loader and
''' records a SHA-1 of the form's values, and Save skips the subclass write when the values still
''' hash the same. FormularioVisible derives from the state whether the form stays shown.
''' </summary>
Public MustInherit Class FormBase
    Inherits WriteOperation

#Region "Properties"
    Public ElFormularioEsVisibleAlGuardarCorrectamente As Boolean = True
    ''' <summary>
    ''' Shown while pending, initialized or failed, and hidden while running or in any other state.
    ''' After success it is shown only if ElFormularioEsVisibleAlGuardarCorrectamente is True.
    ''' </summary>
    Public ReadOnly Property FormularioVisible As Boolean
        Get
            Select Case State
                Case WriteOperationStatus.Failed
                    Return True
                Case WriteOperationStatus.Pending
                    Return True
                Case WriteOperationStatus.Running
                    Return False
                Case WriteOperationStatus.Successful
                    Return ElFormularioEsVisibleAlGuardarCorrectamente
                Case WriteOperationStatus.Initialized
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property
#End Region

    Public Sub New(_HeLlaadoAiniciar As Boolean)
    End Sub

    Protected MustOverride Function _iniAsync() As Task(Of Tuple(Of Boolean, String))

    Private inisha1 As String
    ''' <summary>
    ''' Values are joined with no separator and hashed, and a match with the snapshot sets success
    ''' without calling _Save or Wait. An empty dictionary, or a snapshot never taken, always leads
    ''' to the write.
    ''' </summary>
    Public Async Function Save(Session As IUserSession) As Task(Of WriteOperation)
        Dim values = _ToDic()
        If values.IsEmpty = False Then
            Dim valuesSha1 = String.Join("", values.Values).ToSHA1
            If valuesSha1 = inisha1 Then
                setSuccessfulState("")
                Return Me
            End If
        End If
        Await _Save(Session)
        Await Wait()
        Return Me
    End Function

    Public Async Function Iniciar_Async() As Task(Of Tuple(Of Boolean, String))
        Dim result = Await _iniAsync()
        ' A Nothing result counts as success, so the snapshot is still taken.
        If result IsNot Nothing AndAlso result.Item1 = False Then
            setErrorState(result.Item2)
        Else
            Dim values = _ToDic()
            If Not values.IsEmpty Then inisha1 = String.Join("", values.Values).ToSHA1
            setInitializedState("Form ini")
        End If
        Return result
    End Function
    Protected MustOverride Function _Save(Session As IUserSession) As Task
    Public MustOverride Function _GetValidationError() As String
    Public MustOverride Function _ToDic() As Dictionary(Of String, String)

End Class
