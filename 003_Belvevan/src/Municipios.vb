Imports System.IO
Imports System.Text

''' <summary>
''' Maestro de municipios españoles cargado desde el CSV incrustado de INE/DGT.
''' Diseño:
'''   - La fuente real es un CSV en DataValidation/ cargado como resource
'''     EmbeddedResource desde el proyecto (ver .vbproj).
'''   - Los datos se cargan al primer acceso al módulo. Tras la primera llamada
'''     están disponibles en memoria sin coste adicional.
'''   - Búsquedas O(1) vía diccionarios indexados.
'''
''' Uso:
'''   Dim muni = Municipios.GetMunicipio("Oviedo")        ' normaliza tildes/case
'''   Dim uno  = Municipios.GetMunicipioByCodigoINE("33009")
'''   Dim k    = Municipios.SearchMunicipio("Santiago")   ' devuelve todas las
'''                                                       ' coincidencias ordenadas
''' </summary>
Public Module Municipios

    ''' <summary>Catálogo completo de municipios cargado desde el CSV incrustado.</summary>
    Public ReadOnly AllMunicipios As IReadOnlyList(Of MunicipioData) = LoadMunicipios()

    ''' <summary>
    ''' These indexes read AllMunicipios, so they must stay declared below it.
    ''' </summary>
    Private ReadOnly _porCodigoINE As Dictionary(Of String, MunicipioData) = BuildIndexPorCodigoINE()
    Private ReadOnly _porProvincia As Dictionary(Of String, List(Of MunicipioData)) = BuildIndexPorProvincia()

    Private Function LoadMunicipios() As List(Of MunicipioData)
        Dim result As New List(Of MunicipioData)()
        Dim asm = GetType(MunicipioData).Assembly
        Dim resources = asm.GetManifestResourceNames()
        Dim resource As String = resources.FirstOrDefault(Function(n) n.EndsWith(".municipios_ine.csv", StringComparison.OrdinalIgnoreCase))
        ' With no embedded file the catalogue is empty, and every search returns Nothing or an
        ' empty list.
        If resource Is Nothing Then Return result

        Using stream = asm.GetManifestResourceStream(resource)
            Using reader As New StreamReader(stream, Encoding.UTF8)
                reader.ReadLine() ' header: provincia;cod_muni;dc;nombre
                Do Until reader.EndOfStream
                    Dim line = reader.ReadLine()
                    If String.IsNullOrWhiteSpace(line) Then Continue Do
                    Dim fields = line.Split(";"c)
                    ' Rows with fewer than four fields are skipped, and fields past the fourth are
                    ' ignored.
                    If fields.Length < 4 Then Continue Do
                    result.Add(New MunicipioData(fields(0).Trim(), fields(1).Trim(), fields(2).Trim(), fields(3).Trim()))
                Loop
            End Using
        End Using
        Return result
    End Function

    Private Function BuildIndexPorCodigoINE() As Dictionary(Of String, MunicipioData)
        Dim dict As New Dictionary(Of String, MunicipioData)(StringComparer.Ordinal)
        For Each m In AllMunicipios
            ' If two rows share a code, the later row wins.
            dict(m.CodigoINE) = m
        Next
        Return dict
    End Function

    Private Function BuildIndexPorProvincia() As Dictionary(Of String, List(Of MunicipioData))
        Dim dict As New Dictionary(Of String, List(Of MunicipioData))(StringComparer.Ordinal)
        For Each m In AllMunicipios
            If Not dict.ContainsKey(m.CodigoProvincia) Then
                dict(m.CodigoProvincia) = New List(Of MunicipioData)()
            End If
            ' Each province list keeps the file's row order, which decides which of several
            ' matches comes first.
            dict(m.CodigoProvincia).Add(m)
        Next
        Return dict
    End Function

    ''' <summary>Búsqueda exacta por código INE de 5 dígitos (4 con cero a la izquierda en provincias &lt; 10 no se admiten aquí; usar 5 dígitos).</summary>
    Public Function GetMunicipioByCodigoINE(codigoINE As String) As MunicipioData
        If codigoINE.IsEmpty() Then Return Nothing
        codigoINE = codigoINE.Trim()
        Dim result As MunicipioData = Nothing
        ' Exact ordinal lookup after trimming, with no zero padding added.
        _porCodigoINE.TryGetValue(codigoINE, result)
        Return result
    End Function

    ''' <summary>Búsqueda exacta por nombre (ignora tildes y case). Si indicas CP de provincia se restringe a esa provincia (más rápido y evita homónimos).</summary>
    Public Function GetMunicipio(nombre As String, Optional codigoProvincia As String = Nothing) As MunicipioData
        If nombre.IsEmpty() Then Return Nothing
        Dim matches = SearchMunicipio(nombre, codigoProvincia)
        ' Takes the first candidate in catalogue order. If no exact name matched, this can be a
        ' partial match from the second pass.
        Return If(matches.IsNotEmpty(), matches.First(), Nothing)
    End Function

    ''' <summary>Búsqueda devuelve TODOS los municipios cuyo nombre coincide con <paramref name="query"/> bajo la normalización (tilde/case). Si encuentra match exacto, lo devuelve primero. Si no hay match exacto, devuelve coincidencias por WebSearchMode (subsecuencias: query debe aparecer en orden dentro del nombre).</summary>
    Public Function SearchMunicipio(query As String, Optional codigoProvincia As String = Nothing) As List(Of MunicipioData)
        Dim result As New List(Of MunicipioData)()
        If query.IsEmpty() Then Return result

        Dim normQuery = ValidationUtils.NormalizeLocationName(query)
        Dim candidates As IEnumerable(Of MunicipioData) = AllMunicipios
        ' The province code is trimmed, and an unknown code leaves no candidates.
        If codigoProvincia.IsNotEmpty() Then
            candidates = GetMunicipiosByProvincia(codigoProvincia)
        End If

        ' 1) Coincidencia exacta (case-insensitive + sin tildes) contra cada componente del nombre
        '    (el CSV devuelve formas "Ramirás/Ramiráns" en Galicia, etc.)
        For Each m In candidates
            For Each part In m.Nombre.Split("/"c)
                If ValidationUtils.NormalizeLocationName(part).EqualsIgnoreCase(normQuery) Then
                    result.Add(m)
                    ' Stops after the first matching form so a town whose two forms both match is
                    ' added only once.
                    Exit For
                End If
            Next
        Next
        ' The partial pass runs only when no exact match was found.
        If result.IsNotEmpty() Then Return result

        ' 2) Coincidencia por WebSearchMode (subsecuencia de caracteres)
        For Each m In candidates
            ' Uses the raw query and the full name, including both "/" forms, not the normalized
            ' values.
            If m.Nombre.ContainsWebSearchMode(query) Then result.Add(m)
        Next
        Return result
    End Function

    ''' <summary>Lista completa de municipios de una provincia.</summary>
    Public Function GetMunicipiosByProvincia(codigoProvincia As String) As List(Of MunicipioData)
        If codigoProvincia.IsEmpty() Then Return New List(Of MunicipioData)()
        Dim list As List(Of MunicipioData) = Nothing
        If _porProvincia.TryGetValue(codigoProvincia.Trim(), list) Then
            ' Returns a copy so callers cannot change the shared index.
            Return New List(Of MunicipioData)(list)
        End If
        Return New List(Of MunicipioData)()
    End Function

    ''' <summary>Devuelve True si el nombre coincide (normalizado) con algún municipio. Si <paramref name="codigoProvincia"/> no se indica, acepta homónimos entre provincias.</summary>
    Public Function IsValidMunicipio(nombre As String, Optional codigoProvincia As String = Nothing) As Boolean
        ' A near match from the partial fallback in SearchMunicipio does not count as valid.
        Dim m = GetMunicipio(nombre, codigoProvincia)
        Return m IsNot Nothing AndAlso m.Nombre.Split("/"c).Any(Function(part) ValidationUtils.NormalizeLocationName(part).EqualsIgnoreCase(ValidationUtils.NormalizeLocationName(nombre)))
    End Function

End Module
