' Turns the JSON of a dashboard layout into plain objects. BelvevanDashboarWidgetDTO reads one
' board widget: its position, size and icon, its optional linked section, report and dynamic
' document, and its list of items. Each item becomes a WidgetItemDTO, whose numeric type picks at
' most one nested model to parse its "datos" object. BelvevanDashboardListDTO reads a dashboard
' entry for listings and derives a cleaned display title and an icon URL. All parsing happens in
' constructors, so each object is filled on creation and needs no later calls in any order.
Imports System.Text.Json
''' <summary>
''' Representa un elemento (widget) del tablero de la maquetación
''' </summary>
Public Class BelvevanDashboarWidgetDTO

#Region "PROPIEDADES PRINCIPALES"
    ''' <summary>
    ''' Indica si solo puede lanzarse en modo visual del widget
    ''' </summary>
    Public IsReadOnly As Boolean
    ''' <summary>
    ''' Representa el icono del menu
    ''' </summary>
    Public IconoURL As String
    Public Title As String
    ''' <summary>
    ''' El titulo formateado para su presentación. 
    ''' </summary>
    Public ReadOnly Property DisplayTitle As String
        Get
            ' VB's <> treats Nothing as equal to "", so a missing title skips the Contains call
            ' and is returned as it is. Only titles holding the " > " separator go through
            ' RemoveFirstSegments, and Trim then drops the whitespace left at either end.
            If Title <> "" AndAlso Title.Contains(" > ") Then
                Return Title.RemoveFirstSegments(" > ").Trim
            Else
                Return Title
            End If
        End Get
    End Property
    Public ID As String
    Public Type As Integer
    Public X As Integer
    Public Y As Integer
    Public Height As Integer
    Public Width As Integer
#End Region

#Region "PROPIEDADES COMPLEMENTARIAS"
    ''' <summary>
    ''' These optional links stay Nothing unless the matching JSON property is non-null when the
    ''' constructor runs, so callers must test them before use.
    ''' </summary>
    Public Section As BelvevanSectionDTO
    Public Report As BelvevanReportDTO
    Public DynamicDocument As BelvevanDynamicDocumentDTO
#End Region


#Region "PROPIEDADES COMPLEMENTARIAS"
    ''' <summary>
    ''' Los items del widget, es decir, las caracteristicas que tiene
    ''' </summary>
    Public Items As New List(Of WidgetItemDTO)
#End Region

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="jObject"></param>
    Public Sub New(jObject As JsonElement)
        ' String.Intern shares one instance for equal strings across the many widgets built from a
        ' layout. It throws on Nothing, so construction only succeeds when these two reads yield a
        ' string.
        Title = String.Intern(jObject.ReadSTR("nombre"))
        ID = String.Intern(jObject.ReadSTR("id"))
        Type = jObject.ReadINT("tipo")
        ' X and Y pass 0 as a default to ReadINT, while Type, Height and Width use the
        ' single-argument overload, so a missing key for those follows that overload's handling.
        X = jObject.ReadINT("x", 0)
        Y = jObject.ReadINT("y", 0)
        Height = jObject.ReadINT("alto")
        Width = jObject.ReadINT("ancho")
        IsReadOnly = jObject.ReadBool("sololectura")
        Dim mImagen = jObject.ReadSTR("icono")
        ' The icon text is resolved in order. A GUID becomes a .png path on the public CDN, and
        ' otherwise a value starting with "http" is used as given. Anything else, such as
        ' "logo.png", leaves IconoURL as Nothing, and so does an empty value.
        If mImagen <> "" Then
            If mImagen.IsGUID Then
                IconoURL = $"https://cdn.example/public/{mImagen}.png"
            ElseIf mImagen.StartsWith("http") Then
                IconoURL = mImagen
            End If
        End If
        ' Each linked object is built only when its property is non-null, so the nested
        ' constructors are never handed a null element from here.
        If jObject.ReadProperty("seccion").IsNotNull Then
            Me.Section = New BelvevanSectionDTO(jObject.ReadProperty("seccion"))
        End If
        If jObject.ReadProperty("informe").IsNotNull Then
            Me.Report = New BelvevanReportDTO(jObject.ReadProperty("informe"))
        End If
        If jObject.ReadProperty("docdinamico").IsNotNull Then
            Me.DynamicDocument = New BelvevanDynamicDocumentDTO(jObject.ReadProperty("docdinamico"))
        End If
        ' Items is created at its declaration, so it is never Nothing; it simply stays empty when
        ' "elementos" is absent.
        If jObject.ReadProperty("elementos").IsNotNull Then
            ' EnumerateArray needs "elementos" to be a JSON array. Items are appended in array
            ' order, and that is the order consumers see.
            For Each jElement In jObject.ReadProperty("elementos").EnumerateArray
                Me.Items.Add(New WidgetItemDTO(jElement))
            Next
        End If
        Me.URL = jObject.ReadSTR("url")
        ' The section and row targets are kept as raw text, not parsed to Guid the way the dynamic
        ' document reads its IDs.
        OpensectionID = jObject.ReadSTR("abrirseccionid")
        OpenRowId = jObject.ReadSTR("abrirregistroid")
    End Sub
    ''' <summary>
    ''' URL de la sección que genera
    ''' </summary>
    Public URL As String
    ''' <summary>
    ''' ID del la sección a abrir si se pulsa
    ''' </summary>
    Public OpensectionID As String
    ''' <summary>
    ''' El ID del registro a abrir si se pulsa
    ''' </summary>
    Public OpenRowId As String
End Class
''' <summary>
''' A light list entry for a dashboard, separate from the widget layout. All five properties are
''' read-only and set only by the constructor, while the display values are computed on each access
''' rather than stored.
''' </summary>
Public Class BelvevanDashboardListDTO
    Public ReadOnly Property Title As String
    Public ReadOnly Property Name As String
    Public ReadOnly Property Nivel As String
    Public ReadOnly Property Icon As String
    Public ReadOnly Property ID As String

    ''' <summary>
    ''' Cleans Title in three passes on every call: it drops the part before " &gt; ", then a
    ''' leading whole-number segment before ".", then the tags " B1" to " B5" and " E1" to " E5". A
    ''' leading segment like "12" is dropped, but one like "A1" is kept, because Integer.TryParse
    ''' rejects it.
    ''' </summary>
    Public ReadOnly Property DisplayTitle() As String
        Get
            Dim VR = Me.Title
            If VR <> "" AndAlso VR.Contains(" > ") Then
                VR = VR.RemoveFirstSegments(" > ").Trim
            End If
            ' Only a numeric first segment is removed, so a dotted title whose leading part
            ' contains letters stays intact. An empty first segment is also rejected by
            ' Integer.TryParse.
            If VR <> "" AndAlso VR.Contains(".") Then
                Dim mFirstPart = VR.GetFirstSegments("."c)
                Dim segment1 As Integer = Nothing
                If Integer.TryParse(mFirstPart, segment1) Then
                    VR = VR.RemoveFirstSegments(".").Trim
                End If
            End If
            ' The ten tag checks are separate Ifs, each run once in this order, and each sees the
            ' string as the checks above left it. For "X B1 E2", the B checks see the " E2" ending
            ' and pass over it, and they are not repeated after " E2" is stripped.
            If VR.EndsWith(" B1") Then
                VR = VR.RemoveEnd(3).Trim
            End If
            If VR.EndsWith(" B2") Then
                VR = VR.RemoveEnd(3).Trim
            End If
            If VR.EndsWith(" B3") Then
                VR = VR.RemoveEnd(3).Trim
            End If
            If VR.EndsWith(" B4") Then
                VR = VR.RemoveEnd(3).Trim
            End If
            If VR.EndsWith(" B5") Then
                VR = VR.RemoveEnd(3).Trim
            End If
            If VR.EndsWith(" E1") Then
                VR = VR.RemoveEnd(3).Trim
            End If
            If VR.EndsWith(" E2") Then
                VR = VR.RemoveEnd(3).Trim
            End If
            If VR.EndsWith(" E3") Then
                VR = VR.RemoveEnd(3).Trim
            End If
            If VR.EndsWith(" E4") Then
                VR = VR.RemoveEnd(3).Trim
            End If
            If VR.EndsWith(" E5") Then
                VR = VR.RemoveEnd(3).Trim
            End If
            Return VR
        End Get
    End Property

    ''' <summary>
    ''' When Icon is Nothing or empty, this returns the fixed folder image on the CDN. Otherwise
    ''' Icon is used as a file name with .png under the same public path; no GUID test is made,
    ''' unlike the widget icon.
    ''' </summary>
    Public Function URLIcon() As String
        If String.IsNullOrEmpty(Me.Icon) Then
            Return "https://cdn.example/public/dashboar_play_folder.svg"
        Else
            Return $"https://cdn.example/public/{Me.Icon}.png"
        End If
    End Function

    ''' <summary>
    ''' The strings are interned as in the widget. Title comes from "titulo" here, whereas the
    ''' widget takes its title from "nombre", which this class stores as Name.
    ''' </summary>
    Public Sub New(jObject As JsonElement)
        Title = String.Intern(jObject.ReadSTR("titulo"))
        Name = String.Intern(jObject.ReadSTR("nombre"))
        Nivel = String.Intern(jObject.ReadSTR("nivel"))
        Icon = String.Intern(jObject.ReadSTR("icono"))
        ID = String.Intern(jObject.ReadSTR("id"))
    End Sub
End Class
''' <summary>
''' One element inside a widget: its geometry plus a raw "datos" object. From that object the
''' constructor builds at most one of the typed models below, according to Type, and every other
''' Data_ field stays Nothing.
''' </summary>
Public Class WidgetItemDTO
    Public Type As Integer
    Public X As Integer
    Public Y As Integer
    Public Height As Integer
    Public Width As Integer
    ''' <summary>
    ''' Data keeps the raw element, so keys that the typed models do not map can still be read.
    ''' </summary>
    Public Data As JsonElement

    ''' <summary>
    ''' Only the field matching Type is set, so check Type or test for Nothing before reading one of
    ''' these.
    ''' </summary>
    Public Data_TextTypeC As TextTypeC
    Public Data_PieChartTypeC As PieChartTypeC
    Public Data_IndicatorTypeC As IndicatorTypeC
    Public Data_Report As ReportTypeC
    Public Data_SearchTypeC As SearchTypeC
    Public Data_TextAlgorithmTypeC As TextAlgorithmTypeC
    Public Data_RadialTypeC As RadialTypeC
    Public Data_BarTypeC As BarTypeC
    Public Data_ImageTypeC As ImageTypeC
    Public Data_NumericAlgorithmTypeC As NumericAlgorithmTypeC
    Public Data_MeterTypeC As MeterTypeC
    Public Data_ImageAlgorithmTypeC As ImageAlgorithmTypeC
    Public Data_ButtonTypeC As ButtonTypeC
    Public Data_AutomaticPercentageTypeC As AutomaticPercentageTypeC
    Public Data_TextRESTTypeC As TextRESTTypeC
    Public Data_ChartType1C As ChartType1C
    Public Data_ChartType2C As ChartType2C
    Public Data_ChartType3C As ChartType3C
#Region "MODELOS"
    'Las clases/modelos para el Json
    Public Class TextTypeC
        Public SampleText As String
        Public FontSize As Integer
        Public FontLight As Boolean
        Public FontBold As Boolean
        Public HorizontalAlignment As Integer
        Public VerticalAlignment As Integer
        Public DisplayText As String
        Public DisplayTextColor As String
        Public CSSStyles As String

        ''' <summary>
        ''' FontSize is an Integer read with ReadINT here. Other text models use Decimal (ReadDec)
        ''' or String (ReadSTR), so a field's type and its reader must change together.
        ''' </summary>
        Public Sub New(jsonElement As JsonElement)
            FontSize = jsonElement.ReadINT("fuentetamano")
            FontLight = jsonElement.ReadBool("fuentelight")
            FontBold = jsonElement.ReadBool("fuentenegrita")
            HorizontalAlignment = jsonElement.ReadINT("alineacionh")
            VerticalAlignment = jsonElement.ReadINT("alineacionv")
            CSSStyles = jsonElement.ReadSTR("css")
            DisplayText = jsonElement.ReadSTR("vtexto")
            DisplayTextColor = jsonElement.ReadSTR("vcolor")
        End Sub
    End Class
    Public Class PieChartTypeC
        Public PieValue1 As Decimal
        Public PieValue2 As Decimal
        Public PieValue3 As Decimal
        Public PieValue4 As Decimal
        Public PieValue5 As Decimal
        Public PieValue6 As Decimal
        Public PieValue7 As Decimal
        Public PieValue8 As Decimal
        Public PieColor1 As String
        Public PieColor2 As String
        Public PieColor3 As String
        Public PieColor4 As String
        Public PieColor5 As String
        Public PieColor6 As String
        Public PieColor7 As String
        Public PieColor8 As String

        Public Sub New(jsonElement As JsonElement)
            ' There are eight fixed slots, where valorN pairs with colorN for N from 1 to 8. No
            ' total or share is computed here, so any slice proportion is left to the consumer.
            PieValue1 = jsonElement.ReadDec("valor1")
            PieValue2 = jsonElement.ReadDec("valor2")
            PieValue3 = jsonElement.ReadDec("valor3")
            PieValue4 = jsonElement.ReadDec("valor4")
            PieValue5 = jsonElement.ReadDec("valor5")
            PieValue6 = jsonElement.ReadDec("valor6")
            PieValue7 = jsonElement.ReadDec("valor7")
            PieValue8 = jsonElement.ReadDec("valor8")
            PieColor1 = jsonElement.ReadSTR("color1")
            PieColor2 = jsonElement.ReadSTR("color2")
            PieColor3 = jsonElement.ReadSTR("color3")
            PieColor4 = jsonElement.ReadSTR("color4")
            PieColor5 = jsonElement.ReadSTR("color5")
            PieColor6 = jsonElement.ReadSTR("color6")
            PieColor7 = jsonElement.ReadSTR("color7")
            PieColor8 = jsonElement.ReadSTR("color8")
        End Sub
    End Class
    Public Class IndicatorTypeC
        Public IndicatorText As String
        Public IndicatorValue As Decimal
        Public IndicatorColor As String

        Public Sub New(jsonElement As JsonElement)
            IndicatorText = jsonElement.ReadSTR("texto")
            IndicatorValue = jsonElement.ReadDec("valor")
            IndicatorColor = jsonElement.ReadSTR("color")
        End Sub
    End Class
    Public Class ReportTypeC
        Public LargeOptionBar As Boolean
        Public SmallOptionBar As Boolean
        Public HideColumnHeaders As Boolean
        Public HideBottomSummaries As Boolean
        Public HideFilters As Boolean
        Public ReportId As String
        Public TextColor As String

        Public Sub New(jsonElement As JsonElement)
            LargeOptionBar = jsonElement.ReadBool("barragrande")
            ' Keys must match the JSON exactly, including the "ñ" in "barrapequeña". The two bar
            ' flags are read independently of each other.
            SmallOptionBar = jsonElement.ReadBool("barrapequeña")
            HideColumnHeaders = jsonElement.ReadBool("ocultarcolumnas")
            HideBottomSummaries = jsonElement.ReadBool("ocultarresumenes")
            HideFilters = jsonElement.ReadBool("ocultarfiltros")
            ' The report reference is kept as text from "informe", the same key that SearchTypeC
            ' reads into Report.
            ReportId = jsonElement.ReadSTR("informe")
            TextColor = jsonElement.ReadSTR("colortexto")
        End Sub
    End Class
    Public Class SearchTypeC
        Public Report As String

        Public Sub New(jsonElement As JsonElement)
            Me.Report = jsonElement.ReadSTR("informe")
        End Sub
    End Class
    Public Class TextAlgorithmTypeC
        Public FontSize As Decimal
        Public FontLight As Boolean
        Public FontBold As Boolean
        Public HorizontalAlignment As Integer
        Public VerticalAlignment As Integer
        Public CSSStyles As String
        Public DisplayText As String
        Public DisplayTextColor As String
        Public Sub New(jsonElement As JsonElement)
            ' These are the same keys as TextTypeC, but FontSize is a Decimal read with ReadDec
            ' instead of an Integer.
            FontSize = jsonElement.ReadDec("fuentetamano")
            FontLight = jsonElement.ReadBool("fuentelight")
            FontBold = jsonElement.ReadBool("fuentenegrita")
            HorizontalAlignment = jsonElement.ReadINT("alineacionh")
            VerticalAlignment = jsonElement.ReadINT("alineacionv")
            CSSStyles = jsonElement.ReadSTR("css")
            DisplayText = jsonElement.ReadSTR("vtexto")
            DisplayTextColor = jsonElement.ReadSTR("vcolor")
        End Sub
    End Class
    Public Class RadialTypeC
        Public Opacity As Decimal
        Public DisplayText As String
        Public TextColor As String
        Public Sub New(jsonElement As JsonElement)
            Opacity = jsonElement.ReadDec("opacidad")
            DisplayText = jsonElement.ReadSTR("texto")
            TextColor = jsonElement.ReadSTR("color")
        End Sub
    End Class
    Public Class BarTypeC
        Public InvertDirection As Boolean
        Public IsVertical As Boolean
        Public BarColor As String
        Public BarValue As Decimal
        Public MaxBarValue As Decimal
        Public Sub New(jsonElement As JsonElement)
            InvertDirection = jsonElement.ReadBool("invertir")
            IsVertical = jsonElement.ReadBool("esvertical")
            BarColor = jsonElement.ReadSTR("color")
            ' The value and the maximum are stored as read and unclamped; no fill ratio is worked
            ' out in this class.
            BarValue = jsonElement.ReadDec("valor")
            MaxBarValue = jsonElement.ReadDec("maximo")
        End Sub
    End Class
    Public Class ImageTypeC
        Public RepresentationMode As Integer
        Public IsFillByPercentage As Boolean
        Public PercentageOpacity As Decimal
        Public Opacity As Decimal
        Public ImageToShow As Guid
        Public ImagePercentageValue As Decimal
        Public Sub New(jsonElement As JsonElement)
            ' ImageTypeC and ImageAlgorithmTypeC read the same six keys into differently named
            ' fields, and ImageAlgorithmTypeC also reads "redondear". A key change in one mapping
            ' applies to both.
            RepresentationMode = jsonElement.ReadINT("modorepresentacion")
            IsFillByPercentage = jsonElement.ReadBool("modoporcentual")
            PercentageOpacity = jsonElement.ReadDec("modoporcentual_opacidad")
            Opacity = jsonElement.ReadDec("opacidad")
            ImageToShow = jsonElement.ReadGuid("imagen")
            ImagePercentageValue = jsonElement.ReadDec("valorporciento")
        End Sub
    End Class
    Public Class NumericAlgorithmTypeC
        Public FontSize As String
        Public FontLight As Boolean
        Public FontBold As Boolean
        Public HorizontalAlignment As Integer
        Public VerticalAlignment As Integer
        Public CompressValue As Boolean
        Public IsPercentage As Boolean
        Public IsCurrency As Boolean
        Public PrecisionRounding As Integer
        Public DisplayText As String
        Public DisplayTextColor As String
        Public FixedPrefix As String
        Public FixedSuffix As String
        Public CSS As String
        Public Sub New(jsonElement As JsonElement)
            ' FontSize is a String in this model and is read with ReadSTR, so it is passed on as
            ' text rather than as a number.
            FontSize = jsonElement.ReadSTR("fuentetamano")
            FontLight = jsonElement.ReadBool("fuentelight")
            FontBold = jsonElement.ReadBool("fuentenegrita")
            HorizontalAlignment = jsonElement.ReadINT("alineacionh")
            VerticalAlignment = jsonElement.ReadINT("alineacionv")
            CompressValue = jsonElement.ReadBool("comprimir")
            CSS = jsonElement.ReadSTR("css")
            IsPercentage = jsonElement.ReadBool("esporcentaje")
            IsCurrency = jsonElement.ReadBool("esmoneda")
            ' PrecisionRounding holds the "decimales" count. No rounding, prefix, suffix,
            ' percentage or currency formatting is applied in this class.
            PrecisionRounding = jsonElement.ReadINT("decimales")
            DisplayText = jsonElement.ReadSTR("vtexto")
            DisplayTextColor = jsonElement.ReadSTR("vcolor")
            FixedPrefix = jsonElement.ReadSTR("prefijo")
            FixedSuffix = jsonElement.ReadSTR("sufijo")
        End Sub
    End Class
    Public Class MeterTypeC
        Public ShowPercentage As Boolean
        Public ShowValue As Boolean
        Public ShowMaxValue As Boolean
        Public CompressValue As Boolean
        Public MeterColor1 As String
        Public MeterColor2 As String
        Public MaxMeterValue As Decimal
        Public MeterValue As Decimal
        Public MeterMeasurement As String
        Public Sub New(jsonElement As JsonElement)
            ShowPercentage = jsonElement.ReadBool("verporcentaje")
            ShowValue = jsonElement.ReadBool("vervalor")
            ShowMaxValue = jsonElement.ReadBool("vervalormax")
            CompressValue = jsonElement.ReadBool("comprimir")
            MeterColor1 = jsonElement.ReadSTR("color1")
            MeterColor2 = jsonElement.ReadSTR("color2")
            MaxMeterValue = jsonElement.ReadDec("valormax")
            ' The value, the maximum and the two colours are stored as read; the Show flags and
            ' CompressValue are only carried along for the consumer.
            MeterValue = jsonElement.ReadDec("valor")
            MeterMeasurement = jsonElement.ReadSTR("medidatipo")
        End Sub
    End Class
    Public Class ImageAlgorithmTypeC
        Public RepresentationMode As Integer
        Public Alpha100 As Decimal
        Public FillPercentageMode As Boolean
        Public Alpha100PercentFill As Decimal
        Public RoundImage As Boolean
        Public ValuePercentage As Decimal
        Public ImageToShow As Guid
        Public Sub New(jsonElement As JsonElement)
            RepresentationMode = jsonElement.ReadINT("modorepresentacion")
            FillPercentageMode = jsonElement.ReadBool("modoporcentual")
            Alpha100PercentFill = jsonElement.ReadDec("modoporcentual_opacidad")
            ValuePercentage = jsonElement.ReadDec("valorporciento")
            RoundImage = jsonElement.ReadBool("redondear")
            Alpha100 = jsonElement.ReadDec("opacidad")
            ImageToShow = jsonElement.ReadGuid("imagen")
        End Sub
    End Class
    Public Class ButtonTypeC
        Public DisplayText As String
        Public SmallButtonMode As Boolean
        Public FixedSize As String
        Public ReportID As String
        Public SectionToAdd As String
        Public Icon As String
        Public DynamicDocID As String
        Public Sub New(jsonElement As JsonElement)
            ' Keys include "ñ" ("modopequeño", "tamañofijo"). The report, dynamic document and
            ' section targets are each read separately, so more than one may be set at once.
            SmallButtonMode = jsonElement.ReadBool("modopequeño")
            FixedSize = jsonElement.ReadSTR("tamañofijo")
            DisplayText = jsonElement.ReadSTR("texto")
            ReportID = jsonElement.ReadSTR("informeid")
            DynamicDocID = jsonElement.ReadSTR("docdinamicoid")
            SectionToAdd = jsonElement.ReadSTR("seccionid")
            Icon = jsonElement.ReadSTR("icono")
        End Sub
    End Class
    Public Class AutomaticPercentageTypeC
        Public FontSize As Decimal
        Public FontLight As Boolean
        Public FontBold As Boolean
        Public HorizontalAlignment As Integer
        Public VerticalAlignment As Integer
        Public DecimalPlaces As Integer
        Public VisualModifierEnabled As Boolean
        Public UseMaxValueAsReference As Boolean
        Public Value As Decimal
        Public MaxValue As Decimal
        Public CSSStyles As String
        Public Sub New(jsonElement As JsonElement)
            FontSize = jsonElement.ReadDec("fuentetamano")
            FontLight = jsonElement.ReadBool("fuentelight")
            FontBold = jsonElement.ReadBool("fuentenegrita")
            HorizontalAlignment = jsonElement.ReadINT("alineacionh")
            VerticalAlignment = jsonElement.ReadINT("alineacionv")
            CSSStyles = jsonElement.ReadSTR("css")
            ' No percentage is computed here. Value, MaxValue and DecimalPlaces are passed on as
            ' read, so a zero MaxValue reaches the consumer unchanged.
            DecimalPlaces = jsonElement.ReadINT("decimales")
            VisualModifierEnabled = jsonElement.ReadBool("vermodificador")
            UseMaxValueAsReference = jsonElement.ReadBool("usarmaxref")
            Value = jsonElement.ReadDec("valor")
            MaxValue = jsonElement.ReadDec("valormax")
        End Sub
    End Class
    Public Class TextRESTTypeC
        Public FontSize As Decimal
        Public FontLight As Boolean
        Public FontBold As Boolean
        Public HorizontalAlignment As Integer
        Public VerticalAlignment As Integer
        Public CSSStyles As String
        Public Sub New(jsonElement As JsonElement)
            ' Only font, alignment and CSS keys are read; no display text or colour belongs to
            ' this model.
            FontSize = jsonElement.ReadDec("fuentetamano")
            FontLight = jsonElement.ReadBool("fuentelight")
            FontBold = jsonElement.ReadBool("fuentenegrita")
            HorizontalAlignment = jsonElement.ReadINT("alineacionh")
            VerticalAlignment = jsonElement.ReadINT("alineacionv")
            CSSStyles = jsonElement.ReadSTR("css")
        End Sub
    End Class
    Public Class ChartType1C
        Public StyleDescription As String
        Public ChartAlgorithm1 As ResolvedAlgorithmWidgetDTO
        Public ChartColor1 As String
        Public Sub New(jsonElement As JsonElement)
            ChartColor1 = jsonElement.ReadSTR("color1")
            ' Unlike ChartType2C and ChartType3C, the style here is a string from "estilo1", not
            ' an integer from "estilo".
            StyleDescription = jsonElement.ReadSTR("estilo1")
            ' The algorithm result is built without the IsNotNull test used for the widget's
            ' optional parts, so "valores1" is expected in every type 1 payload.
            ChartAlgorithm1 = New ResolvedAlgorithmWidgetDTO(jsonElement.ReadProperty("valores1"))
        End Sub
    End Class
    Public Class ChartType2C
        Public StyleCode As Integer
        Public ChartColor1 As String
        Public ChartColor2 As String
        Public ChartText1 As String
        Public ChartText2 As String
        Public ChartAlgorithm1 As ResolvedAlgorithmWidgetDTO
        Public ChartAlgorithm2 As ResolvedAlgorithmWidgetDTO
        Public StyleIndex As Integer
        Public Sub New(jsonElement As JsonElement)
            ' Series N reads textoN, colorN and valoresN. ChartType3C repeats the same pattern for
            ' a third series.
            ChartText1 = jsonElement.ReadSTR("texto1")
            ChartColor1 = jsonElement.ReadSTR("color1")
            ChartAlgorithm1 = New ResolvedAlgorithmWidgetDTO(jsonElement.ReadProperty("valores1"))
            ChartText2 = jsonElement.ReadSTR("texto2")
            ChartColor2 = jsonElement.ReadSTR("color2")
            ChartAlgorithm2 = New ResolvedAlgorithmWidgetDTO(jsonElement.ReadProperty("valores2"))
            StyleIndex = jsonElement.ReadINT("estilo")
        End Sub

    End Class
    Public Class ChartType3C
        Public ValueString As String
        Public StyleCode As Integer
        Public ChartColor1 As String
        Public ChartColor2 As String
        Public ChartColor3 As String
        Public ChartText1 As String
        Public ChartText2 As String
        Public ChartText3 As String
        Public ChartAlgorithm1 As ResolvedAlgorithmWidgetDTO
        Public ChartAlgorithm2 As ResolvedAlgorithmWidgetDTO
        Public ChartAlgorithm3 As ResolvedAlgorithmWidgetDTO
        Public StyleIndex As Integer
        Public Sub New(jsonElement As JsonElement)
            ChartText1 = jsonElement.ReadSTR("texto1")
            ChartColor1 = jsonElement.ReadSTR("color1")
            ChartAlgorithm1 = New ResolvedAlgorithmWidgetDTO(jsonElement.ReadProperty("valores1"))
            ChartText2 = jsonElement.ReadSTR("texto2")
            ChartColor2 = jsonElement.ReadSTR("color2")
            ChartAlgorithm2 = New ResolvedAlgorithmWidgetDTO(jsonElement.ReadProperty("valores2"))
            ChartText3 = jsonElement.ReadSTR("texto3")
            ChartColor3 = jsonElement.ReadSTR("color3")
            ChartAlgorithm3 = New ResolvedAlgorithmWidgetDTO(jsonElement.ReadProperty("valores3"))
            StyleIndex = jsonElement.ReadINT("estilo")
        End Sub
    End Class
    Public Class ResolvedAlgorithmWidgetDTO
        Public StartDate As Date?
        Public EndDate As Date?
        Public Values As String()
        Public Labels As String()
        Public Unit As String
        Public Sub New(jsonElement As JsonElement)
            ' Start and end are nullable Dates, so a series may carry no bound on either side.
            StartDate = jsonElement.ReadSTR("desde").ToDateDesdeMySQLNulable_UTC
            EndDate = jsonElement.ReadSTR("hasta").ToDateDesdeMySQLNulable_UTC
            ' ToArray turns each read list into an array. Values stay as strings, leaving numeric
            ' parsing to the consumer, and nothing checks that Values and Labels have the same
            ' length.
            Values = jsonElement.ReadListDirectSTR("valores").ToArray
            Labels = jsonElement.ReadListDirectSTR("etiquetas").ToArray
            Unit = jsonElement.ReadSTR("unit")
        End Sub
    End Class
#End Region
    Public Sub New(jsonElement As JsonElement)
        ' Every read here passes 0 as a default, and 0 is also the text type code in the Select
        ' below.
        Type = jsonElement.ReadINT("tipo", 0)
        X = jsonElement.ReadINT("x", 0)
        Y = jsonElement.ReadINT("y", 0)
        Height = jsonElement.ReadINT("alto", 0)
        Width = jsonElement.ReadINT("ancho", 0)
        Data = jsonElement.ReadProperty("datos")

        ' Only the listed codes build a model. Codes 2, 14 and 18, and any other value, leave
        ' every Data_ field Nothing and keep only the raw Data. For example, Type 7 builds
        ' BarTypeC from Data, and Data_TextTypeC stays Nothing.
        Select Case Type
            Case 0
                Data_TextTypeC = New TextTypeC(Data)
            Case 1
                Data_ChartType1C = New ChartType1C(Data)
            Case 3
                Data_PieChartTypeC = New PieChartTypeC(Data)
            Case 4
                Data_IndicatorTypeC = New IndicatorTypeC(Data)
            Case 5
                Data_Report = New ReportTypeC(Data)
            Case 6
                Data_RadialTypeC = New RadialTypeC(Data)
            Case 7
                Data_BarTypeC = New BarTypeC(Data)
            Case 8
                Data_ImageTypeC = New ImageTypeC(Data)
            Case 9
                Data_SearchTypeC = New SearchTypeC(Data)
            Case 10
                Data_TextAlgorithmTypeC = New TextAlgorithmTypeC(Data)
            Case 11
                Data_NumericAlgorithmTypeC = New NumericAlgorithmTypeC(Data)
            Case 12
                Data_MeterTypeC = New MeterTypeC(Data)
            Case 13
                Data_ImageAlgorithmTypeC = New ImageAlgorithmTypeC(Data)
            Case 15
                Data_ButtonTypeC = New ButtonTypeC(Data)
            Case 16
                Data_AutomaticPercentageTypeC = New AutomaticPercentageTypeC(Data)
            Case 17
                Data_TextRESTTypeC = New TextRESTTypeC(Data)
            Case 19
                Data_ChartType2C = New ChartType2C(Data)
            Case 20
                Data_ChartType3C = New ChartType3C(Data)
        End Select
    End Sub
End Class
