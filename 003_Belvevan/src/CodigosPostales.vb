Imports System.IO
Imports System.Text

''' <summary>
''' Índice CP → municipios para España (5 dígitos).
''' Carga el CSV incrustado como resource y construye diccionarios
''' bidireccionales en memoria.
''' 
''' Uso:
'''   Dim munCP = CodigosPostales.GetMunicipiosByCP("33009")
'''   Dim ok = CodigosPostales.IsCPMatchingMunicipio("33009", "Oviedo")
''' </summary>
Public Module CodigosPostales

    ''' <summary>
    ''' Declaration order matters: module fields initialize top to bottom, and the reverse index
    ''' below is built from this one.
    ''' </summary>
    Private ReadOnly _porCP As Dictionary(Of String, List(Of String)) = LoadCPMunicipios()
    Private ReadOnly _porMunicipio As Dictionary(Of String, List(Of String)) = BuildIndexPorMunicipio()

    Private Function LoadCPMunicipios() As Dictionary(Of String, List(Of String))
        ' Ordinal keys: a postal code matches only as written after trimming, so "3309" never
        ' finds "33009".
        Dim result As New Dictionary(Of String, List(Of String))(StringComparer.Ordinal)
        Dim asm = GetType(MunicipioData).Assembly
        Dim resources = asm.GetManifestResourceNames()
        ' El nombre incrusta las carpetas del proyecto (p.ej. "DataValidation.cp_municipios_ine.csv")
        ' — buscamos por sufijo para evitar depender del path concreto.
        Dim resource As String = resources.FirstOrDefault(Function(n) n.EndsWith("cp_municipios_ine.csv", StringComparison.OrdinalIgnoreCase))
        ' With no embedded file both indexes stay empty, and every lookup returns an empty list or
        ' False instead of throwing.
        If resource Is Nothing Then Return result

        Using stream = asm.GetManifestResourceStream(resource)
            Using reader As New StreamReader(stream, Encoding.UTF8)
                ' The first line is always skipped as a header, even when it holds data.
                reader.ReadLine() ' header: cp;cod_mun
                Do Until reader.EndOfStream
                    Dim line = reader.ReadLine()
                    If String.IsNullOrWhiteSpace(line) Then Continue Do
                    Dim fields = line.Split(";"c)
                    ' Rows with fewer than two fields are skipped, and any fields past the second
                    ' are ignored.
                    If fields.Length < 2 Then Continue Do
                    Dim cp = fields(0).Trim()
                    Dim ine = fields(1).Trim()
                    If Not result.ContainsKey(cp) Then
                        result(cp) = New List(Of String)()
                    End If
                    ' A repeated postal code and municipality pair is stored once, so each list
                    ' has no duplicates and keeps first-seen order.
                    If Not result(cp).Contains(ine) Then
                        result(cp).Add(ine)
                    End If
                Loop
            End Using
        End Using
        Return result
    End Function

    Private Function BuildIndexPorMunicipio() As Dictionary(Of String, List(Of String))
        Dim reverse As New Dictionary(Of String, List(Of String))(StringComparer.Ordinal)
        ' Built once from the postal code index, so it holds exactly the same pairs seen from the
        ' municipality side.
        For Each kvp In _porCP
            For Each ine In kvp.Value
                If Not reverse.ContainsKey(ine) Then reverse(ine) = New List(Of String)()
                If Not reverse(ine).Contains(kvp.Key) Then reverse(ine).Add(kvp.Key)
            Next
        Next
        Return reverse
    End Function

    ''' <summary>Lista de municipios asociados a un CP (puede ser múltiples, ej. Madrid 28001 → 28079).</summary>
    Public Function GetMunicipiosByCP(cp As String) As List(Of MunicipioData)
        Dim result As New List(Of MunicipioData)()
        If cp.IsEmpty() Then Return result
        cp = cp.Trim()
        Dim matches As List(Of String) = Nothing
        If Not _porCP.TryGetValue(cp, matches) Then Return result
        For Each ine In matches
            ' Codes missing from the municipality catalogue are dropped, so the result can be
            ' shorter than the indexed list, or empty.
            Dim m = Municipios.GetMunicipioByCodigoINE(ine)
            If m IsNot Nothing Then result.Add(m)
        Next
        Return result
    End Function

    ''' <summary>Solo si el CP tiene UN municipio unívoco. Nothing si tiene 0 o múltiples.</summary>
    Public Function GetUnicoMunicipioByCP(cp As String) As MunicipioData
        Dim list = GetMunicipiosByCP(cp)
        ' A code shared by several towns returns Nothing, just like an unknown code.
        Return If(list.Count = 1, list(0), Nothing)
    End Function

    ''' <summary>Códigos postales asociados a un municipio por su código INE (5 dígitos).</summary>
    Public Function GetCPsByMunicipioINE(codigoINE As String) As List(Of String)
        If codigoINE.IsEmpty() Then Return New List(Of String)()
        Dim matches As List(Of String) = Nothing
        If _porMunicipio.TryGetValue(codigoINE.Trim(), matches) Then
            ' Returns a copy so callers cannot change the shared index.
            Return New List(Of String)(matches)
        End If
        Return New List(Of String)()
    End Function

    ''' <summary>
    ''' ¿El CP proporcionado es válido para el municipio dado?
    ''' Útil para validar combinaciones CP + municipio introducidas por usuario.
    ''' </summary>
    Public Function IsCPMatchingMunicipio(cp As String, nombreMunicipio As String) As Boolean
        If cp.IsEmpty() OrElse nombreMunicipio.IsEmpty() Then Return False
        Dim municipios = GetMunicipiosByCP(cp)
        If municipios.IsEmpty() Then Return False
        ' The target is normalized once and then compared with each name form.
        Dim target = ValidationUtils.NormalizeLocationName(nombreMunicipio)
        For Each m In municipios
            ' Names like "A/B" hold two official forms, and a match on either one counts.
            For Each part In m.Nombre.Split("/"c)
                If ValidationUtils.NormalizeLocationName(part).EqualsIgnoreCase(target) Then Return True
            Next
        Next
        Return False
    End Function

End Module
