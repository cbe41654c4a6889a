''' <summary>
''' Parses a pipe-separated text payload into a date and a data count per section GUID.
''' RequiereActualizar compares these with what a cache already holds to decide whether a section
''' needs refreshing. The constructor runs Iniciar and then disposes the response.
''' </summary>
Public Class FechaIAResponse
    Inherits HttpResponseBase
    Public Response As Dictionary(Of Guid, Nullable(Of Date)) = New Dictionary(Of Guid, Date?)
    Public Counts As Dictionary(Of Guid, Integer) = New Dictionary(Of Guid, Integer)

    ''' <summary>
    ''' Returns True if the server count is known (not -1) and exceeds the cached count, or if the
    ''' server date is later than the latest one already fetched. For example, cache 10 and count 12
    ''' gives True. A null date always gives False.
    ''' </summary>
    Public Function RequiereActualizar(SeccionID As Guid, MaxFechaIAConsultada As Date, cantidadDatosEnCache As Integer) As Boolean
        Dim Fecha As Date? = Response.GetM(SeccionID)
        Dim CantidadDatos As Integer = Counts.GetM(SeccionID)
        If Fecha Is Nothing Then Return False 'Hubo un error al pedir la fecha a la tabla de datoscambiosIA
        If CantidadDatos <> -1 AndAlso cantidadDatosEnCache < CantidadDatos Then Return True
        If MaxFechaIAConsultada < Fecha Then Return True
        Return False
    End Function
    Public Sub Iniciar(Obj As HttpResponseGeneric)
        If Obj.IsNull Then Exit Sub
        Dim Linea As String = Obj.Obj_Respuesta_PN.STR()
        Dim Items As String() = Linea.Split("|"c)
        If Items.Length > 0 Then
            For i = 0 To Items.Length - 1
                If Items(i).Contains("=") Then
                    Dim Elems As String() = Items(i).Split("="c)
                    If Elems.Length = 2 Then
                        Dim SeccionID As Guid = Elems(0).ToGUID
                        ' Each item is expected as "id=date#count". A missing "#count" part gives
                        ' count -1. Items without exactly one "=", and items whose id is
                        ' Guid.Empty, are skipped. For a repeated section, TryAdd keeps the first
                        ' entry.
                        Dim DateAndCount As String() = Elems(1).Split("#")
                        Dim Time As DateTime? = DateAndCount(0).ToDateDesdeMySQLNulable_UTC
                        Dim Count As Integer = DateAndCount.GetM(1).INT(-1)
                        If SeccionID <> Guid.Empty Then
                            Me.Response.TryAdd(SeccionID, Time)
                            Me.Counts.TryAdd(SeccionID, Count)
                        End If
                    End If
                End If
            Next
        End If
    End Sub

    Public Sub New(Obj As HttpResponseGeneric)
        MyBase.New(Obj)
        Me.Iniciar(Obj)
        Obj.Dispose()
    End Sub
End Class
