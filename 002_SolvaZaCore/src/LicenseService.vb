Imports System.IO
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports Belvevan

''' <summary>
''' Licencias conocidas del usuario, identificadas por su serie (numero de
''' serie del puesto). La serie es UNICA y ES la clave de cada licencia; el
''' alias (opcional) es solo un nombre libre para que el usuario reconozca
''' la licencia.
''' 
''' El rastro vive en %APPDATA%\Belvevan\licenses.json (JSON). No hay
''' expiracion ni caducidad: Forget(serie) olvida una concreta (borra su
''' Organization + la entrada del store; no actua sobre Desktop); ForgetAll()
''' olvida todas (wipe).
''' 
''' Migracion: la forma antigua solo guardaba la serie actual en settings.cfg;
''' al cargar se incorpora si existe, y cada persistencia lo mantiene al dia
''' con la seleccion actual.
''' </summary>
Public Module LicenseService
  ''' <summary>
  ''' Same file as Paths.LicensePath. Both resolve to AppDataRoot\licenses.json and
  ''' AppDataRoot\settings.cfg.
  ''' </summary>
  Private ReadOnly _
    StorePath As String = Path.Combine(AppDataRoot, "licenses.json")

  Private ReadOnly _
    LegacyCurrentPath As String = Path.Combine(AppDataRoot, "settings.cfg")

  Private ReadOnly SerializerOptions As New JsonSerializerOptions With {.WriteIndented = True}

  Private _loaded As Boolean = False

  ''' <summary>
  ''' Keys compare case-insensitively, so "S-001" and "s-001" are one licence. Every lookup, removal
  ''' and comparison with _currentSerie below follows the same rule.
  ''' </summary>
  Private ReadOnly _items As New Dictionary(Of String, License)(StringComparer.OrdinalIgnoreCase)
  Private _currentSerie As String = ""

  ''' <summary>
  ''' Licencias conocidas para mostrar en el menú: primero la seleccionada
  ''' ahora (si la hay) y después las demás ordenadas por serie.
  ''' </summary>
  Public Function List() As List(Of License)
    EnsureLoaded()
    ' The current licence is excluded here and added first below. With no current serie, the list
    ' is only the sorted rest.
    Dim others = _items.Values.Where(Function(l) Not String.Equals(l.Serie, _currentSerie, StringComparison.OrdinalIgnoreCase)).OrderBy(Function(l) l.Serie, StringComparer.OrdinalIgnoreCase).ToList()
    Dim result As New List(Of License)
    Dim cur = Find(_currentSerie)
    If cur IsNot Nothing Then result.Add(cur)
    result.AddRange(others)
    Return result
  End Function

  ''' <summary>La licencia seleccionada para el lanzamiento actual (la que
  ''' marcó la última llamada a Use); Nothing si no hay ninguna
  ''' seleccionada.</summary>
  Public Function Current() As License
    EnsureLoaded()
    Return Find(_currentSerie)
  End Function

  ''' <summary>Busca una licencia por su serie. Nothing si no está
  ''' presente en el histórico conocido.</summary>
  Public Function Find(serie As String) As License
    EnsureLoaded()
    If serie.IsEmpty Then Return Nothing
    Dim existing As License = Nothing
    _items.TryGetValue(serie, existing)
    Return existing
  End Function

  ''' <summary>
  ''' Marca la licencia con la serie indicada como actual; la crea si no
  ''' existía (sin alias ni tcp). También actualiza LastSeen.
  ''' </summary>
  Public Function Use(serie As String) As License
    EnsureLoaded()
    If serie.IsEmpty Then Return Nothing
    ' The serie is trimmed before lookup and storage, so " S-001 " and "S-001" reach the same
    ' entry.
    serie = serie.Trim()

    Dim entry = Find(serie)
    If entry Is Nothing Then
      entry = New License() With {.Serie = serie}
      _items(serie) = entry
    End If
    ' Round-trip "o" format in UTC. Strings in this format sort in time order.
    entry.LastSeen = DateTime.UtcNow.ToString("o")
    _currentSerie = serie
    ' Persist also rewrites or deletes settings.cfg to match the new selection.
    Persist()
    Return entry
  End Function

  ''' <summary>Persiste una licencia ya existente (que devolvió Find),
  ''' reemplazándola en el JSON. Actualiza LastSeen automáticamente.</summary>
  Public Sub Save(license As License)
    EnsureLoaded()
    ' The serie is not trimmed here. Because of the indexer, a licence whose serie is not yet
    ' known is added rather than rejected.
    If license Is Nothing OrElse license.Serie.IsEmpty Then Return
    license.LastSeen = DateTime.UtcNow.ToString("o")
    _items(license.Serie) = license
    Persist()
  End Sub

  ''' <summary>Olvida una licencia por su serie, sin comprobación previa. Borra su
  ''' directorio de Organization (%APPDATA%\Belvevan\Organization\{serie})
  ''' y la quita del JSON; si era la current, la selección queda vacía (y con
  ''' ella se borra el settings.cfg antiguo para que no migre otra vez). No borra
  ''' Desktop.</summary>
  Public Sub Forget(serie As String)
    EnsureLoaded()
    If serie.IsEmpty Then Return

    ' The directory is removed even when the serie is not in the store. TryDeleteOrganizationDir
    ' refuses paths outside OrganizationRoot.
    TryDeleteOrganizationDir(serie)
    _items.Remove(serie)
    ' Emptying the selection makes Persist delete settings.cfg. Otherwise the next load would
    ' migrate this serie back in.
    If String.Equals(_currentSerie, serie, StringComparison.OrdinalIgnoreCase) Then _currentSerie = ""
    Persist()
  End Sub

  ''' <summary>Olvida TODAS las licencias (botón "limpiar"): borra cada
  ''' Organization, vacía el JSON y la current, y el settings.cfg antiguo. No
  ''' borra Desktop.</summary>
  Public Sub ForgetAll()
    EnsureLoaded()
    ' Iterates over a snapshot of the keys, taken before the Clear below.
    For Each serie In _items.Keys.ToList()
      TryDeleteOrganizationDir(serie)
    Next
    _items.Clear()
    _currentSerie = ""
    ' The files are deleted instead of persisted empty. settings.cfg must go too, or
    ' MigrateLegacyCurrent would bring its serie back on the next load.
    TryDeleteFile(StorePath)
    TryDeleteFile(LegacyCurrentPath)
  End Sub

  ''' <summary>Borra SOLO la selección (current), dejando las licencias sin tocar.
  ''' El historial, Organization y Desktop quedan como estaban; los siguientes
  ''' arranques empiezan sin licencia seleccionada.</summary>
  Public Sub ClearCurrent()
    EnsureLoaded()
    ' Nothing is selected, so the files are not rewritten.
    If _currentSerie.IsEmpty Then Return
    _currentSerie = ""
    Persist()
  End Sub

  Private Sub EnsureLoaded()
    If _loaded Then Return
    ' The flag is set before loading, so a failed or partial load is not retried in this process.
    _loaded = True
    LoadFromStore()
    ' Runs after the store so that a "current" read from JSON wins. The legacy serie only fills an
    ' empty selection.
    MigrateLegacyCurrent()
    ' Drops a selection that names no known licence, so Current() and List() never point at a
    ' missing entry.
    If _currentSerie.IsNotEmpty AndAlso Not _items.ContainsKey(_currentSerie) Then
      _currentSerie = ""
    End If
  End Sub

  ' ===========
  ' Load/persist JSON
  ' ===========
  ' %APPDATA%\Belvevan\licenses.json:
  ' { "current": "S-001", "licenses": { "S-001": { "tcpDir":...,"tcpPass":...,"lastSeen":...,"alias":"..." }, ... } }
  ' Si existe, se incorpora además el antiguo settings.cfg.

  Private Class LicenseFile
    <JsonPropertyName("current")> Public Property Current As String
    <JsonPropertyName("licenses")> Public Property Licenses As Dictionary(Of String, License)
  End Class

  Private Sub LoadFromStore()
    If Not File.Exists(StorePath) Then Return
    Dim json As String
    Try
      json = File.ReadAllText(StorePath)
    Catch
      Return
    End Try
    ' An empty file counts as no history.
    If json.IsEmpty Then Return

    Try
      Using doc = JsonDocument.Parse(json)
        Dim root = doc.RootElement
        If root.ValueKind <> JsonValueKind.Object Then Return

        Dim licensesEl As JsonElement = Nothing
        ' Only the wrapped format carries "current". The flat map falls to the Else branch with no
        ' selection.
        If root.TryGetProperty("licenses", licensesEl) Then
          LoadLicensesFromObject(licensesEl)
          Dim currentEl As JsonElement = Nothing
          If root.TryGetProperty("current", currentEl) AndAlso currentEl.ValueKind = JsonValueKind.String Then
            ' A JSON null becomes "", meaning no selection.
            _currentSerie = If(currentEl.GetString(), "")
          End If
        Else
          ' compatibilidad: el propio objeto raíz es el mapa serie→entrada
          LoadLicensesFromObject(root)
        End If
      End Using
    Catch
      ' JSON corrupto: se arranca sin rastro.
    End Try
  End Sub

  Private Sub LoadLicensesFromObject(el As JsonElement)
    If el.ValueKind <> JsonValueKind.Object Then Return
    For Each prop In el.EnumerateObject()
      Dim serie = prop.Name
      If serie.IsEmpty Then Continue For
      Dim entry As License = Nothing
      Try
        entry = JsonSerializer.Deserialize(Of License)(prop.Value.GetRawText())
      Catch
        entry = Nothing
      End Try
      ' A corrupt entry still keeps its serie, with empty fields, so the licence is not lost.
      If entry Is Nothing Then entry = New License()
      ' Serie is JsonIgnore, so it always comes from the property name.
      entry.Serie = serie
      _items(serie) = entry
    Next
  End Sub

  Private Sub MigrateLegacyCurrent()
    If Not File.Exists(LegacyCurrentPath) Then Return
    Dim legacy As String
    Try
      legacy = File.ReadAllText(LegacyCurrentPath, System.Text.Encoding.UTF8).Trim()
    Catch
      Return
    End Try
    If legacy.IsEmpty Then Return
    ' The legacy file holds only a serie. An unknown one becomes a bare licence.
    If Not _items.ContainsKey(legacy) Then _items(legacy) = New License() With {.Serie = legacy}
    If _currentSerie.IsEmpty Then _currentSerie = legacy
  End Sub

  Private Sub Persist()
    Try
      TryMkdir(AppDataRoot)
      Dim store As New LicenseFile() With {
        .Current = _currentSerie,
        .Licenses = _items.ToDictionary(Function(kv) kv.Key, Function(kv) kv.Value, StringComparer.OrdinalIgnoreCase)
      }
      Dim json = JsonSerializer.Serialize(store, SerializerOptions)
      File.WriteAllText(StorePath, json)
    Catch
      ' El rastro del launcher no debe romper nunca el arranque.
    End Try
    ' El settings.cfg antiguo sigue a la selección: se borra si no hay
    ' ninguna y se reescribe con la serie actual si la hay.
    Try
      ' An empty selection deletes the legacy file. Otherwise the file is overwritten with exactly
      ' the current serie.
      If _currentSerie.IsEmpty Then
        TryDeleteFile(LegacyCurrentPath)
      Else
        TryMkdir(AppDataRoot)
        File.WriteAllText(LegacyCurrentPath, _currentSerie, System.Text.Encoding.UTF8)
      End If
    Catch
      ' El folder de datos del launcher no debe romper nunca el arranque.
    End Try
  End Sub

  Private Sub TryDeleteOrganizationDir(serie As String)
    Try
      ' The trailing separator makes the prefix test reject sibling folders such as
      ' "Organization2". It also rejects the root itself, e.g. for an empty serie.
      Dim organizationRoot = Path.GetFullPath(Paths.OrganizationRoot).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
      ' GetFullPath resolves ".." first, so a serie like "..\Desktop" lands outside the root and
      ' is skipped.
      Dim organizationDir = Path.GetFullPath(Paths.OrganizationDirectory(serie))
      If Not organizationDir.StartsWith(organizationRoot, StringComparison.OrdinalIgnoreCase) Then Return
      If Directory.Exists(organizationDir) Then
        Directory.Delete(organizationDir, True)
      End If
    Catch
      ' El folder de datos del launcher no debe romper nunca el arranque.
    End Try
  End Sub

  Private Sub TryDeleteFile(path As String)
    Try
      If File.Exists(path) Then File.Delete(path)
    Catch
      ' El folder de datos del launcher no debe romper nunca el arranque.
    End Try
  End Sub
End Module

Public Class License
  ''' <summary>La clave de la licencia: su número de serie del puesto.
  ''' Única y no vacía. NO se serializa: ella es la clave del
  ''' diccionario, no el valor.</summary>
  <JsonIgnore> Public Property Serie As String

  ''' <summary>Nombre libre opcional para que el usuario reconozca la licencia
  ''' (la "etiqueta"). Solo decorativo: NUNCA identifica ni distingue.</summary>
  <JsonPropertyName("alias")> Public Property [Alias] As String

  <JsonPropertyName("tcpDir")> Public Property TcpDir As String
  <JsonPropertyName("tcpPass")> Public Property TcpPass As String
  <JsonPropertyName("lastSeen")> Public Property LastSeen As String

  ''' <summary>Etiqueta visible de la licencia: el alias, o "Sin identificar" si
  ''' el usuario no la ha nombrado (el texto por defecto es solo de mostrar).
  ''' La serie sigue siendo el valor.</summary>
  <JsonIgnore>
  Public ReadOnly Property Label As String
    Get
      ' The fallback text is only for display. It is never stored in Alias.
      Return If([Alias].IsNotEmpty, [Alias], "Sin identificar")
    End Get
  End Property

  ''' <summary>True si el usuario le ha dado un alias propio.</summary>
  <JsonIgnore>
  Public ReadOnly Property HasLabel As Boolean
    Get
      Return [Alias].IsNotEmpty
    End Get
  End Property
End Class
