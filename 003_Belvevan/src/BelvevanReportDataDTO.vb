' Holds one page of report results decoded from a JSON object, together with the section,
' location, business, file and board details sent with it. Cell values are kept in one flat
' row-major array, ArrayRows, whose stride is the number of column labels. The JSON constructor
' builds that array by resolving each index in "datos" against the "valores" string list.
' mIteratorRows walks the array with a single shared reader, moving it one row at a time, and the
' public row enumerators turn each position into a dictionary; GetDynamicsRowsOBJ also types each
' value through the column formats.
Imports System.Runtime.CompilerServices
Imports System.Text.Json

Public Class BelvevanReportDataDTO

    ''' <summary>
    ''' Uses the section's icon id when a section is present and its IconoID is non-empty; otherwise
    ''' it falls back to a fixed default icon image.
    ''' </summary>
    Public ReadOnly Property URLIcon As String
        Get
            If Section IsNot Nothing AndAlso Section.IconoID <> "" Then
                Return $"https://assets-cdn.example/public/{Section.IconoID}.png"
            Else
                Return $"https://assets-cdn.example/public/iconoseccionderivada.png"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Maps a raw cell string to the type its field format declares. STR returns the string
    ''' unchanged, and any format not listed throws InvalidCastException rather than returning the
    ''' raw value.
    ''' </summary>
    Public Function ToDynamicType(value As String, typeX As FieldFormatE) As Object
        Select Case typeX
            Case FieldFormatE.STR
                Return value
            Case FieldFormatE.BOOL
                Return value.BOOL
            Case FieldFormatE.INT
                Return value.INT
            Case FieldFormatE.DEC
                Return value.DEC
            Case FieldFormatE.TIME
                Return value.ToTime
            Case FieldFormatE.DATE
                Return value.ToDate
            Case FieldFormatE.DateAndTime
                Return value.ToDateTime_UTC
            Case FieldFormatE.Guid
                Return value.ToGUID
            Case Else
                Throw New InvalidCastException("No se pudo convertir el valor")
        End Select
    End Function

    Public Sub New(JsonObj As JsonElement)
        If JsonObj.ReadProperty("board").IsNotNull Then Me.board = New BoardDTO(JsonObj.ReadProperty("board"))

        ' String.Intern shares one instance for repeated titles, section ids and column labels
        ' across many report objects.
        Me.Title = String.Intern(JsonObj.ReadSTR("titulo"))
        Me.SectionId = String.Intern(JsonObj.ReadSTR("seccionid"))
        Me.Count = JsonObj.ReadINT("cantidad")
        Me.ResultsPerPage = JsonObj.ReadINT("rpp")
        Me.CurrentPage = JsonObj.ReadINT("pagina")
        Me.TotalResults = JsonObj.ReadINT("totalresultados")
        Me.QuerySearch = JsonObj.ReadSTR("busqueda", "")
        Me.TotalPages = JsonObj.ReadINT("totalpaginas")
        Me.CanAccess = JsonObj.ReadBool("puedeacceder")
        Me.CanDelete = JsonObj.ReadBool("puedeeliminar")
        Me.Notices = JsonObj.ReadListSTR("avisos")
        Me.IconIndex = JsonObj.ReadDic_StrStr("indiceiconos")
        Me.IDIndex = JsonObj.ReadDic_StrStr("indiceids")


        Dim JSONSeccion As JsonElement = JsonObj.ReadProperty("seccion")
        Dim JSONUbicacion As JsonElement = JsonObj.ReadProperty("ubicacion")
        Dim JSONEmpresa As JsonElement = JsonObj.ReadProperty("empresa")
        Dim JSONArchivos As JsonElement = JsonObj.ReadProperty("archivos")

        If JSONSeccion.IsNotNull Then Me.Section = New BelvevanSectionDTO(JSONSeccion)
        If JSONUbicacion.IsNotNull Then Me.Location = New BelvevanLocationDTO(JSONUbicacion)
        If JSONEmpresa.IsNotNull Then Me.Business = New BelvevanBusinessDTO(JSONEmpresa)
        ' Files stays Nothing when "archivos" is absent or empty, so callers must check for
        ' Nothing, not just for an empty dictionary.
        If JSONArchivos.IsNotNull AndAlso JSONArchivos.GetArrayLength > 0 Then
            Me.Files = New Dictionary(Of String, BelvevanFileDTO)
            Dim jsonfile As JsonElement
            Dim File As BelvevanFileDTO
            For Each jsonfile In JSONArchivos.EnumerateArray
                File = New BelvevanFileDTO(jsonfile)
                ' Keyed by the text of the file's Id; Add throws if two entries share an Id.
                Me.Files.Add(File.Id.ToString, File)
            Next

        End If
        JSONSeccion = Nothing
        JSONUbicacion = Nothing
        JSONEmpresa = Nothing
        JSONArchivos = Nothing


        ' Each entry of "datos" is an index into "valores", so a repeated cell value is sent only
        ' once. For example, datos [0,1,0] with valores ["a","b"] gives ArrayRows ["a","b","a"].
        ' An index beyond the end of valores throws.
        Dim JSONDatos = JsonObj.ReadListDirectInt("datos")
        If JSONDatos.Count > 0 Then
            Dim JSONValores As List(Of String) = JsonObj.ReadListSTR("valores")
            ' When "datos" is empty, ArrayRows stays Nothing, which Maximumcharacterspercolumn
            ' treats as no data.
            ReDim Me.ArrayRows(JSONDatos.Count - 1)
            Dim Index As Integer
            For Index = 0 To JSONDatos.Count - 1
                Me.ArrayRows(Index) = JSONValores(JSONDatos(Index))
            Next
            JSONValores.Clear()
            JSONDatos.Clear()
        End If

        Me.Columns = New List(Of BelvevanFieldDTO)
        Me.ColumnsLabels = New List(Of String)
        Dim JSONAColumnas As JsonElement = JsonObj.ReadProperty("columnas")
        If JSONAColumnas.IsNotNull AndAlso JSONAColumnas.GetArrayLength > 0 Then
            For Each JColumna As JsonElement In JSONAColumnas.EnumerateArray
                Me.ColumnsLabels.Add(String.Intern(JColumna.STR))
                ' Each label is also a property name in the "campos" object, whose value describes
                ' that column, so Columns and ColumnsLabels stay in the same order.
                Me.Columns.Add(New BelvevanFieldDTO(JsonObj.ReadProperty("campos").ReadProperty(JColumna.STR)))
            Next
        End If

        Me.ColumnsByKeyword = New Dictionary(Of String, BelvevanFieldDTO)
        For Each field As BelvevanFieldDTO In Me.Columns
            ' TryAdd keeps the first column for a repeated keyword and ignores later ones instead
            ' of throwing.
            Me.ColumnsByKeyword.TryAdd(field.Keyword, field)
        Next
    End Sub

    ''' <summary>
    ''' This constructor leaves Columns and ColumnsByKeyword Nothing, and takes Count from the
    ''' length of arrayData over the number of columns.
    ''' </summary>
    Public Sub New(columnas As List(Of String), arrayData() As String)
        Me.ColumnsLabels = columnas
        Me.ArrayRows = arrayData
        ' Integer division drops a partial trailing row: 10 values over 3 columns give Count 3.
        ' With no columns, Count stays 0 and no rows are iterated.
        If columnas.Count > 0 Then Me.Count = arrayData.Length \ columnas.Count
    End Sub

    Private Iterator Function mIteratorRows() As Generic.IEnumerable(Of BelvevanReportDataReaderBase)
        ' The same reader instance is yielded for every row, so a consumer that keeps it past the
        ' next step sees it moved to the later row.
        Dim Reader = New BelvevanReportDataReaderArray(Me)
        Dim TotalColumnas = Me.ColumnsLabels.Count

        ' Starting one stride before zero lets the first increment land on offset 0; with 3
        ' columns the reader visits offsets 0, 3, 6 and so on.
        Reader.CurrentRow = -TotalColumnas

        ' The loop runs Count times, so Count times ColumnsLabels.Count must not exceed the length of
        ' ArrayRows.
        For Row As Integer = 0 To Me.Count - 1
            Reader.CurrentRow += TotalColumnas
            Yield Reader
        Next
    End Function

    Public Iterator Function GetDynamicsRowsOBJ() As Generic.IEnumerable(Of BelvevanDynamicRowDTO)
        For Each ReaderRow In mIteratorRows()
            Dim dicaux As New Dictionary(Of String, Object)
            For Each item In ReaderRow.ToDic
                ' Needs ColumnsByKeyword, which only the JSON constructor fills; each cell's key
                ' is looked up to pick the format used for conversion.
                Dim field As BelvevanFieldDTO = Me.ColumnsByKeyword.GetM(item.Key)
                dicaux.Add(item.Key, ToDynamicType(item.Value, field.Format))
            Next
            Yield New BelvevanDynamicRowDTO(dicaux, Me)
        Next
    End Function

    Public Iterator Function GetRowsOBJ() As Generic.IEnumerable(Of Dictionary(Of String, Object))
        For Each ReaderRow In mIteratorRows()
            ' Builds a new dictionary for each row; the values are still the cell strings, only
            ' typed as Object.
            Dim dicaux As New Dictionary(Of String, Object)
            For Each item In ReaderRow.ToDic
                dicaux.Add(item.Key, item.Value)
            Next
            Yield dicaux
        Next
    End Function

    Public Iterator Function GetRows() As Generic.IEnumerable(Of Dictionary(Of String, String))
        For Each ReaderRow In mIteratorRows()
            ' Yields whatever ToDic returns for the current reader position; this method makes no
            ' copy of it.
            Yield ReaderRow.ToDic
        Next
    End Function

    Public CanDelete As Boolean


    Public CanAccess As Boolean
    Public CanAdd As List(Of BelvevanSectionDTO)

    Public ColumnsLabels As List(Of String)
    Public Columns As List(Of BelvevanFieldDTO)
    Public ColumnsByKeyword As Dictionary(Of String, BelvevanFieldDTO)
    Public TotalPages As Integer
    Public Title As String

    Public SectionId As String
    Public Section As BelvevanSectionDTO
    Public Count As Integer
    Public ResultsPerPage As Integer
    Public CurrentPage As Integer
    Public TotalResults As Integer
    Public QuerySearch As String
    ''' <summary>
    ''' Starts as an empty list, but the JSON constructor replaces it with the result of
    ''' ReadListSTR.
    ''' </summary>
    Public Notices As New List(Of String)

    Public Location As BelvevanLocationDTO
    Public Business As BelvevanBusinessDTO
    ''' <summary>
    ''' Flat row-major cell strings: the cell for row r and column c is at r * ColumnsLabels.Count +
    ''' c.
    ''' </summary>
    Public ArrayRows As String()

    Public IconIndex As Dictionary(Of String, String)
    Public IDIndex As Dictionary(Of String, String)
    Public Files As Dictionary(Of String, BelvevanFileDTO)

    Public ReadOnly Property Maximumcharacterspercolumn As Dictionary(Of String, Integer)
        Get
            ' Computed once and cached in mMaximumcharacterspercolumn, so later changes to
            ' ArrayRows or ColumnsLabels are not reflected.
            If mMaximumcharacterspercolumn IsNot Nothing Then Return mMaximumcharacterspercolumn
            If ArrayRows Is Nothing Then Return Nothing
            Dim result As New Dictionary(Of String, Integer)
            For index As Integer = 0 To Me.ColumnsLabels.Count - 1
                ' Every column starts at a floor of 4, so a column whose values are "ab" and
                ' "abcdef" reports 6, and a column with only short values reports 4.
                result.Add(Me.ColumnsLabels(index), 4)
            Next

            ' Steps through the flat array one row at a time; rowindex + index then addresses each
            ' cell of that row.
            For rowindex As Integer = 0 To (ArrayRows.Length - 1) Step Me.ColumnsLabels.Count
                For index As Integer = 0 To Me.ColumnsLabels.Count - 1
                    If ArrayRows(rowindex + index).Length > 4 AndAlso result(Me.ColumnsLabels(index)) < ArrayRows(rowindex + index).Length Then
                        result(Me.ColumnsLabels(index)) = ArrayRows(rowindex + index).Length
                    End If
                Next
            Next

            mMaximumcharacterspercolumn = result
            Return mMaximumcharacterspercolumn
        End Get
    End Property
    Private mMaximumcharacterspercolumn As Dictionary(Of String, Integer)
    ''' <summary>
    ''' Set only when the JSON has a non-null "board" property.
    ''' </summary>
    Public board As BoardDTO

End Class
