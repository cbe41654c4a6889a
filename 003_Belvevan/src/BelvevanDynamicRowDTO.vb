' Wraps one report row, held as a keyword-to-value dictionary, so it can serve as a dictionary, as
' an IBelvevanRow and as basic display data. The constructor scans the values to pick the ID,
' section and title. It may then replace the title with a text column whose native name is
' "nombre", and it falls back to the report's section when needed. GetLegible and GetIcon turn a
' raw value into display text or an icon by finding its column in reportInfo and matching dropdown
' items by integer ID. Equality and hashing use only the ID string.
Imports System.Text.Json
Imports System.Web

Public Class BelvevanDynamicRowDTO
	Implements IDataBasicInformation
	Implements IDictionary
	Implements IBelvevanRow, IEquatable(Of Object), IEquatable(Of BelvevanDynamicRowDTO)


	''' <summary>
	''' Report metadata used to format values (columns, icon index, files). When it is Nothing,
	''' GetLegible and GetIcon return "".
	''' </summary>
	Private reportInfo As BelvevanReportDataDTO

	Public ReadOnly Property ID As String Implements IDataBasicInformation.ID
	Public ReadOnly Property SectionId As String
	Public ReadOnly Property Title As String Implements IDataBasicInformation.Title
	Public ReadOnly Property PreviewIMG As String Implements IDataBasicInformation.PreviewIMG
	Public ReadOnly Property PreviewIMGRound As Boolean Implements IDataBasicInformation.PreviewIMGRound
	Public ReadOnly Property IsFixedSize As Boolean Implements IDictionary.IsFixedSize
		Get
			Return False
		End Get
	End Property
	Public ReadOnly Property IsReadOnly As Boolean Implements IDictionary.IsReadOnly
		Get
			Return False
		End Get
	End Property
	''' <summary>
	''' Keys go through ToString, so an integer key 5 reads the entry "5". The getter uses the
	''' dictionary indexer, which throws KeyNotFoundException for an absent key.
	''' </summary>
	Public Property Item(key As Object) As Object Implements IDictionary.Item
		Get
			Return Me.allValues.Item(key.ToString())
		End Get
		Set(value As Object)
			Me.allValues(key.ToString()) = value
		End Set
	End Property
	Public ReadOnly Property Keys As ICollection Implements IDictionary.Keys
		Get
			Return Me.allValues.Keys
		End Get
	End Property
	Public ReadOnly Property Values As ICollection Implements IDictionary.Values
		Get
			Return Me.allValues.Values
		End Get
	End Property
	Public ReadOnly Property Count As Integer Implements ICollection.Count
		Get
			Return Me.allValues.Count
		End Get
	End Property
	Public ReadOnly Property IsSynchronized As Boolean Implements ICollection.IsSynchronized
		Get
			Return False
		End Get
	End Property
	Public ReadOnly Property SyncRoot As Object Implements ICollection.SyncRoot
		Get
			Return Me
		End Get
	End Property


	''' <summary>
	''' Parsed from the string ID on every read; the section and image GUIDs below work the same
	''' way.
	''' </summary>
	Private ReadOnly Property IBelvevanRow_Id As Guid Implements IBelvevanRow.Id
		Get
			Return ID.ToGUID
		End Get
	End Property

	Public ReadOnly Property Label As String Implements IBelvevanRow.Label
		Get
			Return Title
		End Get
	End Property

	Private ReadOnly Property IBelvevanRow_SectionID As Guid Implements IBelvevanRow.SectionID
		Get
			Return SectionId.ToGUID
		End Get
	End Property


	Public ReadOnly Property ImageId As Guid
		Get
			Return PreviewIMG.ToGUID
		End Get
	End Property

	''' <summary>
	''' The constructor keeps the caller's dictionary instance, so writes through Item are visible
	''' to whoever passed it in.
	''' </summary>
	Public allValues As Dictionary(Of String, Object)

	Public Function GetValue(key As String) As Object
		Return Me.allValues.GetM(key, Nothing)
	End Function

	''' <summary>
	''' The typed getters unbox directly, so the stored value must already be that exact type. For
	''' example, a boxed Integer read with GetDec throws InvalidCastException.
	''' </summary>
	Public Function GetDec(key As String) As Decimal
		Return DirectCast(allValues.Item(key), Decimal)
	End Function

	Public Function GetInt(key As String) As Integer
		Return DirectCast(allValues.Item(key), Integer)
	End Function

	Public Function GetDateTime(key As String) As DateTime
		Return DirectCast(allValues.Item(key), DateTime)
	End Function

	Public Function GetBool(key As String) As Boolean
		Return DirectCast(allValues.Item(key), Boolean)
	End Function

	''' <summary>
	''' In demo mode, entity-type keys such as "Cliente" return the key plus a random number from 1
	''' to 10, for example "Cliente 7". Every other key falls through to the normal lookup.
	''' </summary>
	Public Function GetLegible(key As String, modoDemo As Boolean) As String

		If Not modoDemo Then Return GetLegible(key)

		'En modo demo si busco el nombre de la entidad devuelvo el tipo de la entidad
		If Array.Exists({"Cliente", "Clientes", "Proveedor", "Proveedores", "Empleado", "Empleados", "Entidad", "Entidades", "Empresa", "Empresas"}, Function(tipo) tipo = key) Then 'comprobamos en entidades
			Dim numero = random.Next(1, 11)
			Return ($"{key} {numero}")
		End If
		Return GetLegible(key)
	End Function

	Private random As New Random()


	''' <summary>
	''' For a dropdown column, the value is read as an integer and the text of the item with that ID
	''' is returned. If no item matches, or the column has no dropdown, the value is formatted by
	''' the column's format and role. Returns "" when there is no report, no column for the key, or
	''' no value.
	''' </summary>
	Public Function GetLegible(key As String) As String
		If IsNull(reportInfo) Then Return ""
		Dim field As BelvevanFieldDTO = reportInfo.ColumnsByKeyword.GetM(key)
		Dim valor = allValues.GetM(key, "")
		If IsNotNull(field) AndAlso valor IsNot Nothing Then
			Dim vAsString = valor.ToString()
			If field.DropDownItems.HasContent() Then
				Dim valorAsInt As Integer = vAsString.INT()
				For Each dropDownItem In field.DropDownItems
					If dropDownItem.ID = valorAsInt Then Return dropDownItem.Text
				Next
			End If
			Return field.Format.FormatByRolePn(field.Role, vAsString)
		End If
		Return ""
	End Function

	''' <summary>
	''' Turns the looked-up value into text, giving "" instead of Nothing.
	''' </summary>
	Public Function GetMString(key As String, defaultValue As String) As String
		Dim valor = allValues.GetM(key, defaultValue)
		If valor IsNot Nothing Then Return valor.ToString()
		Return ""

	End Function

	''' <summary>
	''' Tries two lookups in order. First, the icon index maps the keyword to another keyword whose
	''' value is a file ID, and that file's url_100 is returned. Otherwise, for a dropdown column,
	''' the icon of the item whose ID equals the value is returned. Returns "" when neither matches.
	''' </summary>
	Public Function GetIcon(key As String) As String
		If IsNull(reportInfo) Then Return ""

		'Busco icono de rowView.Icon
		If key <> "" AndAlso reportInfo IsNot Nothing AndAlso reportInfo.IconIndex IsNot Nothing Then
			Dim keyIcon = reportInfo.IconIndex.GetM(key)
			If keyIcon <> "" Then
				Dim iconId = GetMString(keyIcon, "")
				If iconId <> "" Then
					Dim fileIcon = reportInfo.Files.GetM(iconId)
					If fileIcon IsNot Nothing Then Return fileIcon.url_100
				End If
			End If
		End If

		If key <> "" Then
			Dim field As BelvevanFieldDTO = reportInfo.ColumnsByKeyword.GetM(key)
			Dim valor = allValues.GetM(key, "")
			If field IsNot Nothing AndAlso valor IsNot Nothing Then
				Dim vAsString = valor.ToString()
				If field.DropDownItems.HasContent() Then
					Dim valorAsInt As Integer = vAsString.INT()
					For Each dropDownItem In field.DropDownItems
						If dropDownItem.ID = valorAsInt Then Return dropDownItem.Icon
					Next
				End If

			End If
		End If


		Return ""

	End Function


	Public Function GetM(key As String, defaultValue As Object) As Object
		Return allValues.GetM(key, defaultValue)
	End Function

	''' <summary>
	''' Runs the main constructor first, then replaces the preview image chosen there with the given
	''' image ID as text.
	''' </summary>
	Public Sub New(valuesX As Dictionary(Of String, Object), _reportInfo As BelvevanReportDataDTO, imageId As Guid)
		Me.New(valuesX, _reportInfo)
		_PreviewIMG = STR(imageId)
	End Sub
	Public Sub New(valuesX As Dictionary(Of String, Object), _reportInfo As BelvevanReportDataDTO)
		Me.reportInfo = _reportInfo
		allValues = valuesX
		If valuesX.IsNotNull() Then
			' Keys "id" or "idid" set the ID, and section-like keys set SectionId. The first other
			' value whose text isn't a GUID becomes the title, with its icon and round-image flag
			' taken from that column. Dictionary order decides which value wins.
			For Each value In valuesX
				If value.Key.EqualsIgnoreCase("id") OrElse value.Key.EqualsIgnoreCase("idid") Then
					_ID = value.Value.ToString
				ElseIf value.Key.LikeMIgnoreCase("plantillapid", "seccionid", "seccion id", "secciónid", "sección id") Then
					_SectionId = value.Value.ToString
				ElseIf Title = "" AndAlso Not IsGUID(value.Value?.ToString) Then
					_Title = value.Value.ToString

					'buscar icono si es un view:
					_PreviewIMG = GetIcon(value.Key)
					If IsNotNull(_reportInfo) Then
						Dim column As BelvevanFieldDTO = _reportInfo.Columns.FirstOrDefault(Function(xr) xr.Keyword = value.Key)
						If column IsNot Nothing Then _PreviewIMGRound = column.RoundImage

					End If
				End If
			Next
		End If

		' A text column whose report path has at most one dot and whose native name is "nombre"
		' overrides the title picked above; the loop stops at the first such column. Any exception
		' here is caught and ignored, so the first pass's title stays.
		Try
			If valuesX.IsNotNull AndAlso _reportInfo.IsNotNull Then
				For Each value In valuesX
					Dim field As BelvevanFieldDTO = _reportInfo.Columns.FirstOrDefault(Function(xr) xr.Keyword = value.Key)
					If Not field.IsNull AndAlso field.Format = FieldFormatE.STR AndAlso field.ReportDato <> "" AndAlso
						field.ReportDato.CountCharacters("."c) < 2 AndAlso
						field.NativeName = "nombre" Then
						_Title = value.Value.ToString
						'buscar icono si es un view:
						_PreviewIMG = GetIcon(value.Key)
						If IsNotNull(_reportInfo) Then _PreviewIMGRound = field.RoundImage
						Exit For
					End If
				Next
			End If
		Catch
		End Try

		' The report's section is used only when the row's own section isn't a GUID.
		If _reportInfo.IsNotNull AndAlso _reportInfo.SectionId <> "" AndAlso Not IsGUID(SectionId) Then _SectionId = _reportInfo.SectionId

		' The round-image flag is finally set by whether the section matches one of these fixed
		' section IDs, replacing any value set above.
		_PreviewIMGRound = SectionId.LikeM("eec5029a-440d-4505-8560-b88b3ff5917d", "dfd2c902-56e8-4200-90da-d429ff59dcee", "c6e071c7-776f-4300-aa55-c711fd1da916")
		' A row without an ID gets a new random GUID so it still has an identity for equality and
		' hashing, and its section is cleared.
		If ID = "" Then
			_ID = Guid.NewGuid().ToString
			_SectionId = ""
		End If
	End Sub

	Sub Add(key As Object, value As Object) Implements IDictionary.Add
		Throw New NotImplementedException()
	End Sub

	Sub Clear() Implements IDictionary.Clear
		Throw New NotImplementedException()
	End Sub

	Function Contains(key As Object) As Boolean Implements IDictionary.Contains
		Throw New NotImplementedException()
	End Function

	Function GetEnumerator() As IDictionaryEnumerator Implements IDictionary.GetEnumerator
		Throw New NotImplementedException()
	End Function

	Sub Remove(key As Object) Implements IDictionary.Remove
		Throw New NotImplementedException()
	End Sub

	Sub CopyTo(array As Array, index As Integer) Implements ICollection.CopyTo
		Throw New NotImplementedException()
	End Sub

	Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
		Throw New NotImplementedException()
	End Function

	''' <summary>
	''' Two rows are equal when their ID strings are equal, whatever their values. VB string "="
	''' treats Nothing and "" as equal.
	''' </summary>
	Public Function IEquatable_Equals(other As Object) As Boolean Implements IEquatable(Of Object).Equals
		If other Is Nothing Then
			Return False
		End If

		Dim otherRow = TryCast(other, BelvevanDynamicRowDTO)
		If otherRow Is Nothing Then
			Return False
		End If

		Return otherRow.ID = ID
	End Function

	Public Function IEquatable_Equals(other As BelvevanDynamicRowDTO) As Boolean Implements IEquatable(Of BelvevanDynamicRowDTO).Equals
		If other Is Nothing Then
			Return False
		End If

		Return other.ID = ID
	End Function

	''' <summary>
	''' Nothing hashes like "", which keeps the hash consistent with the "=" comparison used in the
	''' Equals methods.
	''' </summary>
	Public Overrides Function GetHashCode() As Integer
		If ID IsNot Nothing Then
			Return ID.GetHashCode()
		Else
			Return "".GetHashCode()
		End If
	End Function

	Public Overloads Function Equals(other As BelvevanDynamicRowDTO) As Boolean
		If other Is Nothing Then
			Return False
		End If

		Return ID = other.ID
	End Function

	''' <summary>
	''' After the type check, delegates to the typed overload so both paths compare IDs the same
	''' way.
	''' </summary>
	Public Overrides Function Equals(obj As Object) As Boolean
		If obj Is Nothing Then
			Return False
		End If

		Dim otherRow = TryCast(obj, BelvevanDynamicRowDTO)
		If otherRow Is Nothing Then
			Return False
		End If

		Return Equals(otherRow)
	End Function

End Class
