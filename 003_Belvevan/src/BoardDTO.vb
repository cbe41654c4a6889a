''' <summary>
''' Turns nested board JSON into a tree of rows ("filas"), columns ("columnas"), cards ("tarjetas")
''' and card values ("datos"), each level built by its parent's constructor. Every level creates its
''' child list before reading, so the lists exist even when the JSON lacks the array. The two lookup
''' methods walk this tree by a card's RegistroID: one returns the card and the other returns the
''' row that holds it. Row, column and card IDs arrive as strings under "seccionid" and "datoid" and
''' are turned into Guids by ToGUID.
''' </summary>
Public Class BoardDTO

    Public Filas As List(Of Board_FilaC)

    ''' <summary>
    ''' Searches rows, then columns, then cards in list order and returns the first card whose
    ''' RegistroID matches. It returns Nothing for Guid.Empty, for a missing or empty row list, or
    ''' when no card matches.
    ''' </summary>
    Public Function RecibirTarjetaPorID(ByVal registroID As Guid) As Board_Fila_Columna_TarjetaC
        If registroID = Guid.Empty Then Return Nothing
        If Filas Is Nothing Then Return Nothing
        If Filas.Count = 0 Then Return Nothing
        For Each fila In Filas
            For Each col In fila.Columnas
                For Each tarja In col.Tarjetas
                    If tarja.RegistroID = registroID Then
                        Return tarja
                    End If
                Next

            Next
        Next
        Return Nothing
    End Function
    Public Function RecibirFilaPorTarjeta(ByVal registroID As Guid) As Board_FilaC
        If registroID = Guid.Empty Then Return Nothing
        If Filas Is Nothing Then Return Nothing
        If Filas.Count = 0 Then Return Nothing
        ' With a single row, that row is returned without looking for the card. For example, a
        ' board whose only row has no cards still returns Filas(0) for any non-empty Guid.
        If Filas.Count = 1 Then Return Filas(0)

        For Each fila In Filas
            For Each col In fila.Columnas
                For Each tarja In col.Tarjetas
                    If tarja.RegistroID = registroID Then
                        Return fila
                    End If
                Next
            Next
        Next
        ' Reached only with two or more rows and no matching card in any of them.
        Return Nothing
    End Function

    Public seccionid As String
    Public Titulo As String
    Public UnError As String

    Public Icono As String
    Public Icono_Estilo As Int32 = 0

    ''' <summary>
    ''' Filas is created first, so a JSON object with no "filas" still yields an empty list rather
    ''' than Nothing.
    ''' </summary>
    Public Sub New(JsonObj As Text.Json.JsonElement)
        Filas = New List(Of Board_FilaC)
        UnError = JsonObj.ReadSTR("unerror", "")
        Titulo = JsonObj.ReadSTR("titulo", "")
        seccionid = JsonObj.ReadSTR("seccionid", "")
        Icono = JsonObj.ReadSTR("icono", "")
        ' The default is 0 when "iconoestilo" is absent.
        Icono_Estilo = JsonObj.ReadINT("iconoestilo", 0)
        Dim _filas = JsonObj.ReadProperty("filas")
        ' Only a null check guards this loop. System.Text.Json's EnumerateArray throws
        ' InvalidOperationException if "filas" holds something other than an array.
        If _filas.IsNotNull Then
            For Each fila In _filas.EnumerateArray
                Filas.Add(New Board_FilaC(fila))
            Next
        End If
    End Sub

    Public Class Board_FilaC

        Public Orden As Integer
        Public Titulo As String
        Public Icono As String
        Public Icono_Estilo As Int32 = 0
        Public RegistroID As Guid
        Public SeccionID As Guid
        Public NombreCampo As String
        Public Valor As String

        Public Columnas As List(Of Board_Fila_ColumnaC)

        Public Sub New(JsonObj As Text.Json.JsonElement)
            Columnas = New List(Of Board_Fila_ColumnaC)
            Titulo = JsonObj.ReadSTR("titulo", "")
            Icono = JsonObj.ReadSTR("icono", "")
            ' This level reads the icon style as a string and converts it with INT(0), whereas the
            ' column, card and value levels use ReadINT.
            Icono_Estilo = JsonObj.ReadSTR("iconoestilo", "").INT(0)
            SeccionID = JsonObj.ReadSTR("seccionid", "").ToGUID
            ' A row's RegistroID comes from "datoid", the same key the column and card levels use.
            RegistroID = JsonObj.ReadSTR("datoid", "").ToGUID
            Valor = JsonObj.ReadSTR("valor", "")
            NombreCampo = JsonObj.ReadSTR("nombrecampo", "")
            Dim _col = JsonObj.ReadProperty("columnas")
            If _col.IsNotNull Then
                For Each col In _col.EnumerateArray
                    Columnas.Add(New Board_Fila_ColumnaC(col))
                Next
            End If
        End Sub
    End Class
    ''' <summary>
    ''' A column of a row. It holds the cards read from its "tarjetas" array, along with its field
    ''' name, value and style.
    ''' </summary>
    Public Class Board_Fila_ColumnaC
        Public ____enumid As String
        Public Orden As Decimal
        Public Titulo As String
        Public Estilo As String
        Public Icono As String
        Public AutoOcultar As Boolean

        Public Icono_Estilo As Int32 = 0

        Public RegistroID As Guid
        Public SeccionID As Guid

        Public Tarjetas As List(Of Board_Fila_Columna_TarjetaC)
        Public NombreCampo As String
        Public Valor As String

        ''' <summary>
        ''' Fields without a matching key get empty strings or Guid.Empty through the defaults and
        ''' ToGUID.
        ''' </summary>
        Public Sub New(JsonObj As Text.Json.JsonElement)
            Tarjetas = New List(Of Board_Fila_Columna_TarjetaC)
            NombreCampo = JsonObj.ReadSTR("nombrecampo", "")
            Titulo = JsonObj.ReadSTR("titulo", "")
            Icono = JsonObj.ReadSTR("icono", "")
            Icono_Estilo = JsonObj.ReadINT("iconoestilo", 0)
            SeccionID = JsonObj.ReadSTR("seccionid", "").ToGUID
            RegistroID = JsonObj.ReadSTR("datoid", "").ToGUID
            Estilo = JsonObj.ReadSTR("estilo", "")
            'Puede venir un "Default"
            Valor = JsonObj.ReadSTR("valor", "")
            Dim _tarjetas = JsonObj.ReadProperty("tarjetas")
            If _tarjetas.IsNotNull Then
                For Each item In _tarjetas.EnumerateArray
                    Tarjetas.Add(New Board_Fila_Columna_TarjetaC(item))
                Next
            End If
        End Sub
    End Class
    ''' <summary>
    ''' A card inside a column. Its RegistroID is the key that RecibirTarjetaPorID and
    ''' RecibirFilaPorTarjeta compare against.
    ''' </summary>
    Public Class Board_Fila_Columna_TarjetaC
        Public Orden As Int32
        Public Titulo As String
        Public Estilo As String
        Public Icono As String

        Public Icono_Estilo As Int32 = 0

        Public SeccionID As Guid
        Public RegistroID As Guid
        Public Valores As List(Of Board_Fila_Columna_ValorC)

        Public Columna As Board_Fila_ColumnaC


        Public Sub New(JsonObj As Text.Json.JsonElement)
            Valores = New List(Of Board_Fila_Columna_ValorC)
            Titulo = JsonObj.ReadSTR("titulo", "")
            Icono = JsonObj.ReadSTR("icono", "")
            Icono_Estilo = JsonObj.ReadINT("iconoestilo", 0)
            SeccionID = JsonObj.ReadSTR("seccionid", "").ToGUID
            RegistroID = JsonObj.ReadSTR("datoid", "").ToGUID
            ' Card values are read from "datos", not from a key named after the list.
            Dim _valores = JsonObj.ReadProperty("datos")
            If _valores.IsNotNull Then
                For Each valor In _valores.EnumerateArray
                    Dim _valorC = New Board_Fila_Columna_ValorC(valor)
                    If _valorC IsNot Nothing Then
                        Valores.Add(_valorC)
                    End If
                Next
            End If
        End Sub
    End Class
    ''' <summary>
    ''' One labelled value shown on a card, read from an element of the card's "datos" array.
    ''' </summary>
    Public Class Board_Fila_Columna_ValorC
        Public Etiqueta As String
        Public Titulo As String
        Public Estilo As String
        Public Icono As String

        Public Icono_Estilo As Int32 = 0

        Public SeccionID As Guid
        ''' <summary>
        ''' En el caso de los Boards_Filas el campo valor hace referencia a la Fila
        ''' </summary>
        Public RegistroID As Guid

        Public FormatoDato As Int32
        Public RolDato As Int32


        Public Sub New(JsonObj As Text.Json.JsonElement)
            ' Titulo is filled from the "texto" key.
            Titulo = JsonObj.ReadSTR("texto", "")
            Etiqueta = JsonObj.ReadSTR("etiqueta", "")
            Estilo = JsonObj.ReadSTR("estilo", "")
            Icono = JsonObj.ReadSTR("icono", "")
            Icono_Estilo = JsonObj.ReadINT("iconoestilo", 0)
            SeccionID = JsonObj.ReadSTR("seccionid", "").ToGUID
            RegistroID = JsonObj.ReadSTR("datoid", "").ToGUID
        End Sub
    End Class
End Class
