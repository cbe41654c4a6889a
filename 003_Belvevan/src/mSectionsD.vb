''' <summary>
''' Maps a main section and its list section onto typed row classes and fetches their rows through
''' BelvevanClientC. Each section has a key class holding its Guid and column-key strings, and a row
''' class. The row class reads a string-to-string dictionary in LoadData and writes one back in
''' ToDic, using the same keys as literals. The shared async fetchers call RowsGetAsync with the
''' section Guid and build a fresh row for each returned entry. For each row they run LoadData on
''' the entry's MainRow and then SetDataToBase on the whole entry. The list-aware fetcher also turns
''' each entry's ListRows into list-row objects and pairs them with their main row.
''' </summary>
Friend Class mSectionsD
    ''' <summary>
    ''' Groups everything for the main section: its identifiers, its key class, its row class, a
    ''' wrapper pairing a row with its list rows, and two fetchers. The section Guid appears in
    ''' several places: _SectionID, _SectionIDGUID, the key class's _SectionID, and inside the ___ID
    ''' descriptor text. A change of section must update all of them together.
    ''' </summary>
    Public Class ParametrosDeConfiguracionDeAplicacionesD

        ''' <summary>
        ''' String form of the section Guid. It is a Public Shared field rather than a constant, so
        ''' any code can reassign it at run time. The fetchers below do not read it; they read the
        ''' key class's Guid field instead.
        ''' </summary>
        Public Shared _SectionID As String = "950885ca-66b9-4705-90b0-caec5f2228d1"
        ''' <summary>
        ''' Guid form of the same identifier, built once when the class's shared fields initialise.
        ''' New Guid throws FormatException on text that is not a valid Guid, and inside a shared
        ''' initialiser that surfaces as a type initialisation failure on first use of the class.
        ''' </summary>
        Public Shared _SectionIDGUID As Guid = New Guid("950885ca-66b9-4705-90b0-caec5f2228d1")

        ''' <summary>
        ''' Pairs one main row with the list rows that belong to it, as returned by
        ''' GetRowsWithListAsync. It does no loading itself; both parts arrive already built through
        ''' the constructor.
        ''' </summary>
        Public Class ParametrosDeConfiguracionDeAplicaciones_WithListC
            '   Es el row principal serializado.
            Public MainRow As ParametrosDeConfiguracionDeAplicacionesD.ParametrosDeConfiguracionDeAplicacionesC
            '   Contiene cada uno de los rows del campos lista que también serán serializados
            Public ListRows As New List(Of ParametrosDeConfiguracionDeAplicacionesListaD.ParametrosDeConfiguracionDeAplicacionesListaC)
            '   El contructor se le pasa el MainRow y el ListRows de la consulta normal. 
            Public Sub New(ByVal mainRow As ParametrosDeConfiguracionDeAplicacionesD.ParametrosDeConfiguracionDeAplicacionesC, ByVal listrows As List(Of ParametrosDeConfiguracionDeAplicacionesListaD.ParametrosDeConfiguracionDeAplicacionesListaC))
                ' Both arguments are stored by reference. The caller's List instance becomes
                ' ListRows and replaces the empty list made by the field initialiser, so later
                ' changes through either reference are seen by the other. Passing Nothing leaves
                ' ListRows as Nothing.
                Me.MainRow = mainRow
                Me.ListRows = listrows
            End Sub
        End Class



        ''' <summary>
        ''' Key class for the main section: the section Guid, a table identifier, and the dictionary
        ''' key of each column. LoadData and ToDic in the row class use the same strings as
        ''' literals, not through these fields. Editing a key here alone does not change what those
        ''' two methods read or write.
        ''' </summary>
        Public Class ParametrosDeConfiguracionDeAplicacionesES
            ''' <summary>
            ''' Guid passed to RowsGetAsync by both fetchers of this section. It holds the same
            ''' value as the outer _SectionIDGUID but is a separate Guid value. Reassigning one
            ''' leaves the other unchanged.
            ''' </summary>
            Public Shared _SectionID As New Guid("950885ca-66b9-4705-90b0-caec5f2228d1")
            Public Shared _Table As String = "tpr_20040496402"
            '   Fields
            Public Shared ReferenciaDestinador As String = "pr_200404964025"
            Public Shared HoraLocal As String = "pr_200404964022"
            Public Shared ExportarEnModulos As String = "pr_200404964023"
            Public Shared AutorDelAltaTieneAccesoWeb As String = "pr_200404964036"
            Public Shared ReferenciaAutorDelAlta As String = "pr_200404964020"
            Public Shared FechaAlta_UTC As String = "pr_200404964024"
            ''' <summary>
            ''' Custom field keys share the pr_ prefix and differ only in their digits, so a
            ''' mistyped digit still looks valid. For a field to round trip, LoadData and ToDic must
            ''' use exactly the same literal.
            ''' </summary>
            Public Shared InformacionAdicional As String = "pr_200404971747"
            '   Base Fields
            Public Shared ID As String = "id"
            ''' <summary>
            ''' Base fields use short plain keys that are identical here and in the list section's
            ''' key class. This lets both row classes load the common part of a row with the same
            ''' literals.
            ''' </summary>
            Public Shared TextoPrincipal As String = "nombre"
            Public Shared FechaAltaDato_UTC As String = "fecha"
            Public Shared FechaUltimaModificacion_UTC As String = "fecham"
            Public Shared Eliminado As String = "eliminado"
            Public Shared UsuarioCreadorDelDAto As String = "usuarioid"
            ''' <summary>
            ''' Seccion is stored under plantillapid. LoadData also reads this key with .nombre
            ''' appended to get the display text of the reference.
            ''' </summary>
            Public Shared Seccion As String = "plantillapid"
            Public Shared Posicion As String = "posicion"
            ''' <summary>
            ''' The Empresa property is stored under the key ubicacion. Code looking up this column
            ''' must use this field or that literal, not the property name.
            ''' </summary>
            Public Shared Empresa As String = "ubicacion"
            Public Shared Modificado As String = "modificado"
            Public Shared FechaIndiceActividad_UTC As String = "fechaia"
            Public Shared Fechadesincronizacion_UTC As String = "fechasyn"
            Public Shared FieldsByRole As New Dictionary(Of DedicatedFunctionalityE, String) From {{DedicatedFunctionalityE.DestinadorValorFinal, "pr_23"}}

        End Class
        ''' <summary>
        ''' Typed row of the main section, built on BelvevanRowBase. Each field appears four times:
        ''' a column key in the key class, a shared descriptor built from JSON text, an instance
        ''' field holding that descriptor, and a typed property filled by LoadData and read by
        ''' ToDic. Adding or removing a field means updating all four, plus the constructor,
        ''' LoadData and ToDic.
        ''' </summary>
        Public Class ParametrosDeConfiguracionDeAplicacionesC
            Inherits BelvevanRowBase
            ''' <summary>
            ''' Instance-level descriptor fields, one per property. They are assigned in the
            ''' constructor from the shared ___ fields of the same name and are not changed
            ''' elsewhere in this class.
            ''' </summary>
            Public __ReferenciaDestinador As BelvevanFieldDTO
            Public __HoraLocal As BelvevanFieldDTO
            Public __AutorDelAltaTieneAccesoWeb As BelvevanFieldDTO
            Public __ReferenciaAutorDelAlta As BelvevanFieldDTO
            Public __FechaAlta_UTC As BelvevanFieldDTO
            Public __InformacionAdicional As BelvevanFieldDTO
            Public __ID As BelvevanFieldDTO
            Public __TextoPrincipal As BelvevanFieldDTO
            Public __FechaAltaDato_UTC As BelvevanFieldDTO
            Public __FechaUltimaModificacion_UTC As BelvevanFieldDTO
            Public __Eliminado As BelvevanFieldDTO
            Public __UsuarioCreadorDelDAto As BelvevanFieldDTO
            Public __Seccion As BelvevanFieldDTO
            Public __Posicion As BelvevanFieldDTO
            Public __Empresa As BelvevanFieldDTO
            Public __Modificado As BelvevanFieldDTO
            Public __FechaIndiceActividad_UTC As BelvevanFieldDTO
            Public __Fechadesincronizacion_UTC As BelvevanFieldDTO
            '   Fields
            Public Shared ___ReferenciaDestinador As New BelvevanFieldDTO("{""esid"": false,""eseliminado"": false,""keyword"": ""ReferenciaDestinador"",""etiqueta"": ""Destinador"",""oculta"": false,""formato"": 9,""porubicacion"": false,""seccionrelacionada"": null,""seccionrelacionadaid"": ""relacionesindirectas"",""rol"": 0,""decimales"": ""0"",""multilinea"": false,""obligatorio"": false,""motivobloqueo"": """",""esutc"": false,""aceptasegundos"": false,""aceptacero"": true,""aceptapositivos"": true,""aceptanegativos"": true,""predefinidos_valores"": [],""predefinidos_textos"": [],""predefinidos_iconos"": [],""filtro"": {""titulo"": ""Destinador"",""descripcion"": """",""keyword"": ""ReferenciaDestinador"",""formato"": 9,""rol"": 0,""seccionrelacionada"": null,""desplegableinforme"": null,""rango"": false},""solovalorespredefinidos"": false}")
            ''' <summary>
            ''' Each descriptor's JSON has a keyword equal to the property name and an etiqueta
            ''' equal to the property's DisplayName text. The column key does not appear in it, so
            ''' the link to the dictionary key rests on LoadData and ToDic alone. This one has esutc
            ''' false and aceptasegundos true, and its property is read with the time reader.
            ''' </summary>
            Public Shared ___HoraLocal As New BelvevanFieldDTO("{""esid"": false,""eseliminado"": false,""keyword"": ""HoraLocal"",""etiqueta"": ""Hora local"",""oculta"": false,""formato"": 8,""porubicacion"": false,""seccionrelacionada"": null,""seccionrelacionadaid"": """",""rol"": 21,""decimales"": ""0"",""multilinea"": false,""obligatorio"": false,""motivobloqueo"": """",""esutc"": false,""aceptasegundos"": true,""aceptacero"": true,""aceptapositivos"": true,""aceptanegativos"": true,""predefinidos_valores"": [],""predefinidos_textos"": [],""predefinidos_iconos"": [],""filtro"": {""titulo"": ""Hora local"",""descripcion"": """",""keyword"": ""HoraLocal"",""formato"": 8,""rol"": 21,""seccionrelacionada"": null,""desplegableinforme"": null,""rango"": false},""solovalorespredefinidos"": false}")
            ''' <summary>
            ''' Shared descriptors are created once, when the class's shared fields initialise.
            ''' After that, every instance receives them through the constructor's assignments.
            ''' </summary>
            Public Shared ___AutorDelAltaTieneAccesoWeb As New BelvevanFieldDTO("{""esid"": false,""eseliminado"": false,""keyword"": ""AutorDelAltaTieneAccesoWeb"",""etiqueta"": ""Autor del alta Tiene Acceso web"",""oculta"": false,""formato"": 1,""porubicacion"": false,""seccionrelacionada"": null,""seccionrelacionadaid"": """",""rol"": 0,""decimales"": ""0"",""multilinea"": false,""obligatorio"": false,""motivobloqueo"": """",""esutc"": false,""aceptasegundos"": false,""aceptacero"": true,""aceptapositivos"": true,""aceptanegativos"": true,""predefinidos_valores"": [],""predefinidos_textos"": [],""predefinidos_iconos"": [],""filtro"": {""titulo"": ""Autor del alta Tiene Acceso web"",""descripcion"": """",""keyword"": ""AutorDelAltaTieneAccesoWeb"",""formato"": 1,""rol"": 0,""seccionrelacionada"": null,""desplegableinforme"": null,""rango"": false},""solovalorespredefinidos"": false}")
            ''' <summary>
            ''' Reference descriptors take one of two shapes. Here, seccionrelacionada embeds the
            ''' related section as an object whose id repeats seccionrelacionadaid. Others, such as
            ''' ReferenciaDestinador and Seccion, leave it null and give only a text identifier in
            ''' seccionrelacionadaid.
            ''' </summary>
            Public Shared ___ReferenciaAutorDelAlta As New BelvevanFieldDTO("{""esid"": false,""eseliminado"": false,""keyword"": ""ReferenciaAutorDelAlta"",""etiqueta"": ""Autor del alta"",""oculta"": false,""formato"": 9,""porubicacion"": false,""seccionrelacionada"": {""id"": ""dfd2c902-56e8-4200-90da-d429ff59dcee"",""titulo"": ""Base - Entidades"",""iconoid"": ""c8115d11-a816-46e6-ab63-b1b0a8aecf3d"",""etiquetasingular"": ""Entidad"",""etiquetaplural"": ""Entidades"",""etiquetaesfemenino"": true,""contienelista"": true,""eslista"": false,""esedu"": false,""esbase"": true,""puedeagregar"": false},""seccionrelacionadaid"": ""dfd2c902-56e8-4200-90da-d429ff59dcee"",""rol"": 0,""decimales"": ""0"",""multilinea"": false,""obligatorio"": true,""motivobloqueo"": """",""esutc"": false,""aceptasegundos"": false,""aceptacero"": true,""aceptapositivos"": true,""aceptanegativos"": true,""predefinidos_valores"": [],""predefinidos_textos"": [],""predefinidos_iconos"": [],""filtro"": {""titulo"": ""Autor del alta"",""descripcion"": """",""keyword"": ""ReferenciaAutorDelAlta"",""formato"": 9,""rol"": 0,""seccionrelacionada"": null,""desplegableinforme"": null,""rango"": false},""solovalorespredefinidos"": false}")
            ''' <summary>
            ''' Among the custom fields, only FechaAlta_UTC has esutc true and rango true in its
            ''' filter. Its property is nullable, so LoadData and ToDic use the nullable date-time
            ''' reader and writer for it.
            ''' </summary>
            Public Shared ___FechaAlta_UTC As New BelvevanFieldDTO("{""esid"": false,""eseliminado"": false,""keyword"": ""FechaAlta_UTC"",""etiqueta"": ""Fecha Alta del registro"",""oculta"": false,""formato"": 6,""porubicacion"": false,""seccionrelacionada"": null,""seccionrelacionadaid"": """",""rol"": 21,""decimales"": ""0"",""multilinea"": false,""obligatorio"": true,""motivobloqueo"": """",""esutc"": true,""aceptasegundos"": true,""aceptacero"": true,""aceptapositivos"": true,""aceptanegativos"": true,""predefinidos_valores"": [],""predefinidos_textos"": [],""predefinidos_iconos"": [],""filtro"": {""titulo"": ""Fecha Alta del registro"",""descripcion"": """",""keyword"": ""FechaAlta_UTC"",""formato"": 6,""rol"": 21,""seccionrelacionada"": null,""desplegableinforme"": null,""rango"": true},""solovalorespredefinidos"": false}")
            ''' <summary>
            ''' InformacionAdicional is the only custom field here with multilinea true. It is still
            ''' loaded and saved as plain text through GetM_String and ToSQL_String.
            ''' </summary>
            Public Shared ___InformacionAdicional As New BelvevanFieldDTO("{""esid"": false,""eseliminado"": false,""keyword"": ""InformacionAdicional"",""etiqueta"": ""Información adicional"",""oculta"": false,""formato"": 5,""porubicacion"": false,""seccionrelacionada"": null,""seccionrelacionadaid"": """",""rol"": 140,""decimales"": ""0"",""multilinea"": true,""obligatorio"": false,""motivobloqueo"": """",""esutc"": false,""aceptasegundos"": false,""aceptacero"": true,""aceptapositivos"": true,""aceptanegativos"": true,""predefinidos_valores"": [],""predefinidos_textos"": [],""predefinidos_iconos"": [],""filtro"": {""titulo"": ""Información adicional"",""descripcion"": """",""keyword"": ""InformacionAdicional"",""formato"": 5,""rol"": 140,""seccionrelacionada"": null,""desplegableinforme"": null,""rango"": false},""solovalorespredefinidos"": false}")
            '   Base Fields
            Public Shared ___ID As New BelvevanFieldDTO("{""esid"": true,""eseliminado"": false,""keyword"": ""ID"",""etiqueta"": ""ID"",""oculta"": false,""formato"": 9,""porubicacion"": false,""seccionrelacionada"": {""id"": ""950885ca-66b9-4705-90b0-caec5f2228d1"",""titulo"": ""Parámetros de configuración de aplicaciones"",""iconoid"": ""d1e3bcdd-ea0c-4c4e-a3dd-05ae8ae8e2fd"",""etiquetasingular"": ""Parámetro de configuración de aplicación"",""etiquetaplural"": ""Parámetros de configuración de aplicaciones"",""etiquetaesfemenino"": false,""contienelista"": true,""eslista"": false,""esedu"": false,""esbase"": false,""puedeagregar"": false},""seccionrelacionadaid"": ""950885ca-66b9-4705-90b0-caec5f2228d1"",""rol"": 0,""decimales"": ""22"",""multilinea"": false,""obligatorio"": false,""motivobloqueo"": """",""esutc"": false,""aceptasegundos"": false,""aceptacero"": true,""aceptapositivos"": true,""aceptanegativos"": true,""predefinidos_valores"": [],""predefinidos_textos"": [],""predefinidos_iconos"": [],""filtro"": {""titulo"": ""ID"",""descripcion"": """",""keyword"": ""ID"",""formato"": 9,""rol"": 0,""seccionrelacionada"": null,""desplegableinforme"": null,""rango"": false},""solovalorespredefinidos"": false}")
            ''' <summary>
            ''' The label Nombre appears three times: as etiqueta and as filtro titulo in this JSON,
            ''' and again in the DisplayName attribute on TextoPrincipal. Changing the label means
            ''' changing all three. The list section labels the same nombre key Parámetro.
            ''' </summary>
            Public Shared ___TextoPrincipal As New BelvevanFieldDTO("{""esid"": false,""eseliminado"": false,""keyword"": ""TextoPrincipal"",""etiqueta"": ""Nombre"",""oculta"": false,""formato"": 5,""porubicacion"": false,""seccionrelacionada"": null,""seccionrelacionadaid"": """",""rol"": 0,""decimales"": ""22"",""multilinea"": false,""obligatorio"": false,""motivobloqueo"": """",""esutc"": false,""aceptasegundos"": false,""aceptacero"": true,""aceptapositivos"": true,""aceptanegativos"": true,""predefinidos_valores"": [],""predefinidos_textos"": [],""predefinidos_iconos"": [],""filtro"": {""titulo"": ""Nombre"",""descripcion"": """",""keyword"": ""TextoPrincipal"",""formato"": 5,""rol"": 0,""seccionrelacionada"": null,""desplegableinforme"": null,""rango"": false},""solovalorespredefinidos"": false}")
            ''' <summary>
            ''' Base date descriptors set esutc true and accept seconds. Their properties are
            ''' non-nullable Date and are read with GetM_DateTime, not with the nullable reader used
            ''' for FechaAlta_UTC.
            ''' </summary>
            Public Shared ___FechaAltaDato_UTC As New BelvevanFieldDTO("{""esid"": false,""eseliminado"": false,""keyword"": ""FechaAltaDato_UTC"",""etiqueta"": ""Fecha Alta Dato"",""oculta"": false,""formato"": 6,""porubicacion"": false,""seccionrelacionada"": null,""seccionrelacionadaid"": """",""rol"": 0,""decimales"": ""22"",""multilinea"": false,""obligatorio"": false,""motivobloqueo"": """",""esutc"": true,""aceptasegundos"": true,""aceptacero"": true,""aceptapositivos"": true,""aceptanegativos"": true,""predefinidos_valores"": [],""predefinidos_textos"": [],""predefinidos_iconos"": [],""filtro"": {""titulo"": ""Fecha Alta Dato"",""descripcion"": """",""keyword"": ""FechaAltaDato_UTC"",""formato"": 6,""rol"": 21,""seccionrelacionada"": null,""desplegableinforme"": null,""rango"": true},""solovalorespredefinidos"": false}")
            Public Shared ___FechaUltimaModificacion_UTC As New BelvevanFieldDTO("{""esid"": false,""eseliminado"": false,""keyword"": ""FechaUltimaModificacion_UTC"",""etiqueta"": ""Editado"",""oculta"": false,""formato"": 6,""porubicacion"": false,""seccionrelacionada"": null,""seccionrelacionadaid"": """",""rol"": 0,""decimales"": ""22"",""multilinea"": false,""obligatorio"": false,""motivobloqueo"": """",""esutc"": true,""aceptasegundos"": true,""aceptacero"": true,""aceptapositivos"": true,""aceptanegativos"": true,""predefinidos_valores"": [],""predefinidos_textos"": [],""predefinidos_iconos"": [],""filtro"": {""titulo"": ""Editado"",""descripcion"": """",""keyword"": ""FechaUltimaModificacion_UTC"",""formato"": 6,""rol"": 21,""seccionrelacionada"": null,""desplegableinforme"": null,""rango"": true},""solovalorespredefinidos"": false}")
            ''' <summary>
            ''' Of the descriptors in this class, only ___Eliminado has eseliminado true, just as
            ''' only ___ID has esid true. These JSON flags, not the property names, mark the two
            ''' roles inside the descriptors.
            ''' </summary>
            Public Shared ___Eliminado As New BelvevanFieldDTO("{""esid"": false,""eseliminado"": true,""keyword"": ""Eliminado"",""etiqueta"": ""Eliminado"",""oculta"": false,""formato"": 1,""porubicacion"": false,""seccionrelacionada"": null,""seccionrelacionadaid"": """",""rol"": 0,""decimales"": ""22"",""multilinea"": false,""obligatorio"": false,""motivobloqueo"": """",""esutc"": false,""aceptasegundos"": false,""aceptacero"": true,""aceptapositivos"": true,""aceptanegativos"": true,""predefinidos_valores"": [],""predefinidos_textos"": [],""predefinidos_iconos"": [],""filtro"": {""titulo"": ""Eliminado"",""descripcion"": """",""keyword"": ""Eliminado"",""formato"": 1,""rol"": 0,""seccionrelacionada"": null,""desplegableinforme"": null,""rango"": false},""solovalorespredefinidos"": false}")
            Public Shared ___UsuarioCreadorDelDAto As New BelvevanFieldDTO("{""esid"": false,""eseliminado"": false,""keyword"": ""UsuarioCreadorDelDAto"",""etiqueta"": ""Usuario Creador del dato"",""oculta"": false,""formato"": 9,""porubicacion"": false,""seccionrelacionada"": {""id"": ""dfd2c902-56e8-4200-90da-d429ff59dcee"",""titulo"": ""Base - Entidades"",""iconoid"": ""c8115d11-a816-46e6-ab63-b1b0a8aecf3d"",""etiquetasingular"": ""Entidad"",""etiquetaplural"": ""Entidades"",""etiquetaesfemenino"": true,""contienelista"": true,""eslista"": false,""esedu"": false,""esbase"": true,""puedeagregar"": false},""seccionrelacionadaid"": ""dfd2c902-56e8-4200-90da-d429ff59dcee"",""rol"": 0,""decimales"": ""22"",""multilinea"": false,""obligatorio"": false,""motivobloqueo"": """",""esutc"": false,""aceptasegundos"": false,""aceptacero"": true,""aceptapositivos"": true,""aceptanegativos"": true,""predefinidos_valores"": [],""predefinidos_textos"": [],""predefinidos_iconos"": [],""filtro"": {""titulo"": ""Usuario Creador del dato"",""descripcion"": """",""keyword"": ""UsuarioCreadorDelDAto"",""formato"": 9,""rol"": 0,""seccionrelacionada"": null,""desplegableinforme"": null,""rango"": false},""solovalorespredefinidos"": false}")
            ''' <summary>
            ''' Seccion, like ReferenciaDestinador, leaves seccionrelacionada null and gives
            ''' seccionrelacionadaid as a plain word rather than a Guid. Seccion is also marked
            ''' obligatorio.
            ''' </summary>
            Public Shared ___Seccion As New BelvevanFieldDTO("{""esid"": false,""eseliminado"": false,""keyword"": ""Seccion"",""etiqueta"": ""Sección (Relación Sistema)"",""oculta"": false,""formato"": 9,""porubicacion"": false,""seccionrelacionada"": null,""seccionrelacionadaid"": ""plantillasp"",""rol"": 0,""decimales"": ""22"",""multilinea"": false,""obligatorio"": true,""motivobloqueo"": """",""esutc"": false,""aceptasegundos"": false,""aceptacero"": true,""aceptapositivos"": true,""aceptanegativos"": true,""predefinidos_valores"": [],""predefinidos_textos"": [],""predefinidos_iconos"": [],""filtro"": {""titulo"": ""Sección (Relación Sistema)"",""descripcion"": """",""keyword"": ""Seccion"",""formato"": 9,""rol"": 0,""seccionrelacionada"": null,""desplegableinforme"": null,""rango"": false},""solovalorespredefinidos"": false}")
            Public Shared ___Posicion As New BelvevanFieldDTO("{""esid"": false,""eseliminado"": false,""keyword"": ""Posicion"",""etiqueta"": ""Posición (Orden)"",""oculta"": false,""formato"": 3,""porubicacion"": false,""seccionrelacionada"": null,""seccionrelacionadaid"": """",""rol"": 0,""decimales"": ""22"",""multilinea"": false,""obligatorio"": false,""motivobloqueo"": """",""esutc"": false,""aceptasegundos"": false,""aceptacero"": true,""aceptapositivos"": true,""aceptanegativos"": true,""predefinidos_valores"": [],""predefinidos_textos"": [],""predefinidos_iconos"": [],""filtro"": {""titulo"": ""Posición (Orden)"",""descripcion"": """",""keyword"": ""Posicion"",""formato"": 3,""rol"": 0,""seccionrelacionada"": null,""desplegableinforme"": null,""rango"": false},""solovalorespredefinidos"": false}")
            ''' <summary>
            ''' The related section embedded for Empresa has contienelista false. The entity section
            ''' embedded in the author and creator descriptors has contienelista true.
            ''' </summary>
            Public Shared ___Empresa As New BelvevanFieldDTO("{""esid"": false,""eseliminado"": false,""keyword"": ""Empresa"",""etiqueta"": ""Empresa"",""oculta"": false,""formato"": 9,""porubicacion"": false,""seccionrelacionada"": {""id"": ""8bcba7c2-11b2-4f81-a7a7-35f65de8aa51"",""titulo"": ""Empresas administradas"",""iconoid"": ""b788149e-1c15-4807-9a25-72adf3333e5b"",""etiquetasingular"": ""Empresa administrada"",""etiquetaplural"": ""Empresas administradas"",""etiquetaesfemenino"": true,""contienelista"": false,""eslista"": false,""esedu"": false,""esbase"": false,""puedeagregar"": false},""seccionrelacionadaid"": ""8bcba7c2-11b2-4f81-a7a7-35f65de8aa51"",""rol"": 0,""decimales"": ""22"",""multilinea"": false,""obligatorio"": false,""motivobloqueo"": """",""esutc"": false,""aceptasegundos"": false,""aceptacero"": true,""aceptapositivos"": true,""aceptanegativos"": true,""predefinidos_valores"": [],""predefinidos_textos"": [],""predefinidos_iconos"": [],""filtro"": {""titulo"": ""Empresa"",""descripcion"": """",""keyword"": ""Empresa"",""formato"": 9,""rol"": 0,""seccionrelacionada"": null,""desplegableinforme"": null,""rango"": false},""solovalorespredefinidos"": false}")
            Public Shared ___Modificado As New BelvevanFieldDTO("{""esid"": false,""eseliminado"": false,""keyword"": ""Modificado"",""etiqueta"": ""Modificado"",""oculta"": false,""formato"": 1,""porubicacion"": false,""seccionrelacionada"": null,""seccionrelacionadaid"": """",""rol"": 0,""decimales"": ""22"",""multilinea"": false,""obligatorio"": false,""motivobloqueo"": """",""esutc"": false,""aceptasegundos"": false,""aceptacero"": true,""aceptapositivos"": true,""aceptanegativos"": true,""predefinidos_valores"": [],""predefinidos_textos"": [],""predefinidos_iconos"": [],""filtro"": {""titulo"": ""Modificado"",""descripcion"": """",""keyword"": ""Modificado"",""formato"": 1,""rol"": 0,""seccionrelacionada"": null,""desplegableinforme"": null,""rango"": false},""solovalorespredefinidos"": false}")
            ''' <summary>
            ''' FechaIndiceActividad_UTC and Fechadesincronizacion_UTC are built like the other base
            ''' dates. Their properties are read-only in designers and are filled from fechaia and
            ''' fechasyn.
            ''' </summary>
            Public Shared ___FechaIndiceActividad_UTC As New BelvevanFieldDTO("{""esid"": false,""eseliminado"": false,""keyword"": ""FechaIndiceActividad_UTC"",""etiqueta"": ""Fecha Indice Actividad"",""oculta"": false,""formato"": 6,""porubicacion"": false,""seccionrelacionada"": null,""seccionrelacionadaid"": """",""rol"": 0,""decimales"": ""22"",""multilinea"": false,""obligatorio"": false,""motivobloqueo"": """",""esutc"": true,""aceptasegundos"": true,""aceptacero"": true,""aceptapositivos"": true,""aceptanegativos"": true,""predefinidos_valores"": [],""predefinidos_textos"": [],""predefinidos_iconos"": [],""filtro"": {""titulo"": ""Fecha Indice Actividad"",""descripcion"": """",""keyword"": ""FechaIndiceActividad_UTC"",""formato"": 6,""rol"": 21,""seccionrelacionada"": null,""desplegableinforme"": null,""rango"": true},""solovalorespredefinidos"": false}")
            Public Shared ___Fechadesincronizacion_UTC As New BelvevanFieldDTO("{""esid"": false,""eseliminado"": false,""keyword"": ""Fechadesincronizacion_UTC"",""etiqueta"": ""Fecha de Sincronización"",""oculta"": false,""formato"": 6,""porubicacion"": false,""seccionrelacionada"": null,""seccionrelacionadaid"": """",""rol"": 0,""decimales"": ""22"",""multilinea"": false,""obligatorio"": false,""motivobloqueo"": """",""esutc"": true,""aceptasegundos"": true,""aceptacero"": true,""aceptapositivos"": true,""aceptanegativos"": true,""predefinidos_valores"": [],""predefinidos_textos"": [],""predefinidos_iconos"": [],""filtro"": {""titulo"": ""Fecha de Sincronización"",""descripcion"": """",""keyword"": ""Fechadesincronizacion_UTC"",""formato"": 6,""rol"": 21,""seccionrelacionada"": null,""desplegableinforme"": null,""rango"": true},""solovalorespredefinidos"": false}")
            '   Properties
            <ComponentModel.DisplayName("Destinador")>
            Public Property ReferenciaDestinador As BelvevanBasicInformation
            ''' <summary>
            ''' DisplayName texts repeat each descriptor's etiqueta. Tools that read
            ''' System.ComponentModel attributes, such as property grids, show these texts instead
            ''' of the property names.
            ''' </summary>
            <ComponentModel.DisplayName("Hora local")>
            Public Property HoraLocal As Date?
            ''' <summary>
            ''' Boolean properties start as False on a new row. A row built in code and saved
            ''' without setting them passes False to ToSQL_Boolean.
            ''' </summary>
            <ComponentModel.DisplayName("Autor del alta Tiene Acceso web")>
            Public Property AutorDelAltaTieneAccesoWeb As Boolean
            <ComponentModel.DisplayName("Autor del alta")>
            Public Property ReferenciaAutorDelAlta As BelvevanBasicInformation
            ''' <summary>
            ''' Declared as Date? so the property can hold Nothing, unlike the base date properties
            ''' below, which are plain Date.
            ''' </summary>
            <ComponentModel.DisplayName("Fecha Alta del registro")>
            Public Property FechaAlta_UTC As Date?
            <ComponentModel.DisplayName("Información adicional")>
            Public Property InformacionAdicional As String
            '   Base properties
            <ComponentModel.ReadOnly(True)>
            <ComponentModel.DisplayName("ID")>
            Public Property ID As Guid
            ''' <summary>
            ''' TextoPrincipal has no ReadOnly attribute, so editors that honour the attribute allow
            ''' changing it. ID and the audit fields around it are marked read-only.
            ''' </summary>
            <ComponentModel.DisplayName("Nombre")>
            Public Property TextoPrincipal As String
            ''' <summary>
            ''' ReadOnly(True) is only metadata for designers and editors. It does not stop code
            ''' from assigning the property, and LoadData sets every read-only property directly.
            ''' </summary>
            <ComponentModel.ReadOnly(True)>
            <ComponentModel.DisplayName("Fecha Alta Dato")>
            Public Property FechaAltaDato_UTC As Date
            <ComponentModel.ReadOnly(True)>
            <ComponentModel.DisplayName("Editado")>
            Public Property FechaUltimaModificacion_UTC As Date
            <ComponentModel.ReadOnly(True)>
            <ComponentModel.DisplayName("Eliminado")>
            Public Property Eliminado As Boolean
            <ComponentModel.ReadOnly(True)>
            <ComponentModel.DisplayName("Usuario Creador del dato")>
            Public Property UsuarioCreadorDelDAto As BelvevanBasicInformation
            ''' <summary>
            ''' Seccion is editable in designers while Empresa is read-only, although both are
            ''' reference properties loaded and saved the same way.
            ''' </summary>
            <ComponentModel.DisplayName("Sección (Relación Sistema)")>
            Public Property Seccion As BelvevanBasicInformation
            ''' <summary>
            ''' Posicion is a Decimal, read with GetM_Decimal and written with ToSQL_Decimal. A row
            ''' created in code starts at 0.
            ''' </summary>
            <ComponentModel.DisplayName("Posición (Orden)")>
            Public Property Posicion As Decimal
            <ComponentModel.ReadOnly(True)>
            <ComponentModel.DisplayName("Empresa")>
            Public Property Empresa As BelvevanBasicInformation
            <ComponentModel.ReadOnly(True)>
            <ComponentModel.DisplayName("Modificado")>
            Public Property Modificado As Boolean
            <ComponentModel.ReadOnly(True)>
            <ComponentModel.DisplayName("Fecha Indice Actividad")>
            Public Property FechaIndiceActividad_UTC As Date
            <ComponentModel.ReadOnly(True)>
            <ComponentModel.DisplayName("Fecha de Sincronización")>
            Public Property Fechadesincronizacion_UTC As Date

            ''' <summary>
            ''' Fills every property from one row dictionary, using the same key literals as ToDic.
            ''' Reference fields read two entries: the key itself for the Guid, and the key plus
            ''' ".nombre" for the display text. Each reference property is always assigned a newly
            ''' built BelvevanBasicInformation here, never Nothing, whatever the dictionary holds.
            ''' </summary>
            Public Overrides Sub LoadData(_Datos As Dictionary(Of String, String))
                ' Example: the dictionary holds a Guid under pr_200404964025 and a name under
                ' pr_200404964025.nombre, so ReferenciaDestinador gets both. ToDic later writes
                ' back only the Guid under pr_200404964025, so the name text does not travel back.
                Me.ReferenciaDestinador = New BelvevanBasicInformation(_Datos.GetM_Guid("pr_200404964025"), _Datos.GetM_String("pr_200404964025.nombre"))
                ' HoraLocal is read with the time reader, not the date-time one, and ToDic writes
                ' it with ToSQL_Time_Nullable. The two sides must stay paired.
                Me.HoraLocal = _Datos.GetM_Time_Nullable("pr_200404964022")
                Me.AutorDelAltaTieneAccesoWeb = _Datos.GetM_Boolean("pr_200404964036")
                Me.ReferenciaAutorDelAlta = New BelvevanBasicInformation(_Datos.GetM_Guid("pr_200404964020"), _Datos.GetM_String("pr_200404964020.nombre"))
                ' FechaAlta_UTC is the only property in this LoadData read with
                ' GetM_DateTime_Nullable.
                Me.FechaAlta_UTC = _Datos.GetM_DateTime_Nullable("pr_200404964024")
                Me.InformacionAdicional = _Datos.GetM_String("pr_200404971747")
                '   BaseFields
                Me.ID = _Datos.GetM_Guid("id")
                Me.TextoPrincipal = _Datos.GetM_String("nombre")
                ' Base dates go through GetM_DateTime into non-nullable Date properties. Whatever
                ' that reader returns for a missing or empty value becomes the stored date.
                Me.FechaAltaDato_UTC = _Datos.GetM_DateTime("fecha")
                Me.FechaUltimaModificacion_UTC = _Datos.GetM_DateTime("fecham")
                Me.Eliminado = _Datos.GetM_Boolean("eliminado")
                ' Uses the same two-key pattern as the custom references, here with usuarioid and
                ' usuarioid.nombre. Seccion and Empresa below follow it too.
                Me.UsuarioCreadorDelDAto = New BelvevanBasicInformation(_Datos.GetM_Guid("usuarioid"), _Datos.GetM_String("usuarioid.nombre"))
                Me.Seccion = New BelvevanBasicInformation(_Datos.GetM_Guid("plantillapid"), _Datos.GetM_String("plantillapid.nombre"))
                Me.Posicion = _Datos.GetM_Decimal("posicion")
                Me.Empresa = New BelvevanBasicInformation(_Datos.GetM_Guid("ubicacion"), _Datos.GetM_String("ubicacion.nombre"))
                Me.Modificado = _Datos.GetM_Boolean("modificado")
                Me.FechaIndiceActividad_UTC = _Datos.GetM_DateTime("fechaia")
                Me.Fechadesincronizacion_UTC = _Datos.GetM_DateTime("fechasyn")
            End Sub
            ''' <summary>
            ''' Builds the outgoing dictionary from the properties: 18 entries, six custom keys and
            ''' twelve base keys. References contribute only their Id under the plain key. Other
            ''' values pass through the ToSQL_ helpers with False as the second argument.
            ''' Dictionary.Add throws ArgumentException on a repeated key, so a new field needs a
            ''' key not already added here.
            ''' </summary>
            Public Overrides Function ToDic() As Dictionary(Of String, String)
                ' A new dictionary is built on each call and handed to the caller. The row keeps
                ' no reference to it, so edits to the dictionary do not flow back into the
                ' properties.
                Dim datos As New Dictionary(Of String, String)
                '   Fields
                '   Nombre campo: Destinador
                If ReferenciaDestinador IsNot Nothing Then
                    ' STR converts only the Id of the reference. The display name held in the same
                    ' object is not written anywhere in this dictionary.
                    datos.Add("pr_200404964025", STR(ReferenciaDestinador.Id))
                Else
                    ' Only a reference set to Nothing in code reaches this branch and is written
                    ' as an empty string. Rows that came through LoadData never do, because
                    ' LoadData always builds a new BelvevanBasicInformation for every reference
                    ' field.
                    datos.Add("pr_200404964025", "")
                End If
                '   Nombre campo: Hora local
                datos.Add("pr_200404964022", ToSQL_Time_Nullable(HoraLocal, False))
                '   Nombre campo: Autor del alta Tiene Acceso web
                datos.Add("pr_200404964036", ToSQL_Boolean(AutorDelAltaTieneAccesoWeb, False))
                '   Nombre campo: Autor del alta
                If ReferenciaAutorDelAlta IsNot Nothing Then
                    datos.Add("pr_200404964020", STR(ReferenciaAutorDelAlta.Id))
                Else
                    datos.Add("pr_200404964020", "")
                End If
                '   Nombre campo: Fecha Alta del registro
                datos.Add("pr_200404964024", ToSQL_DateTime_Nullable(FechaAlta_UTC, False))
                '   Nombre campo: Información adicional
                datos.Add("pr_200404971747", ToSQL_String(InformacionAdicional, False))
                '   Base Fields
                '   Nombre campo: ID
                datos.Add("id", ToSQL_Guid(ID, False))
                '   Nombre campo: Nombre
                datos.Add("nombre", ToSQL_String(TextoPrincipal, False))
                '   Nombre campo: Fecha Alta Dato
                datos.Add("fecha", ToSQL_DateTime(FechaAltaDato_UTC, False))
                '   Nombre campo: Editado
                datos.Add("fecham", ToSQL_DateTime(FechaUltimaModificacion_UTC, False))
                '   Nombre campo: Eliminado
                datos.Add("eliminado", ToSQL_Boolean(Eliminado, False))
                '   Nombre campo: Usuario Creador del dato
                If UsuarioCreadorDelDAto IsNot Nothing Then
                    ' The creator, section and company references use the same guard as the custom
                    ' references: their Id when an object is present, an empty string when the
                    ' property is Nothing.
                    datos.Add("usuarioid", STR(UsuarioCreadorDelDAto.Id))
                Else
                    datos.Add("usuarioid", "")
                End If
                '   Nombre campo: Sección (Relación Sistema)
                If Seccion IsNot Nothing Then
                    datos.Add("plantillapid", STR(Seccion.Id))
                Else
                    datos.Add("plantillapid", "")
                End If
                '   Nombre campo: Posición (Orden)
                datos.Add("posicion", ToSQL_Decimal(Posicion, False))
                '   Nombre campo: Empresa
                If Empresa IsNot Nothing Then
                    datos.Add("ubicacion", STR(Empresa.Id))
                Else
                    datos.Add("ubicacion", "")
                End If
                '   Nombre campo: Modificado
                datos.Add("modificado", ToSQL_Boolean(Modificado, False))
                '   Nombre campo: Fecha Indice Actividad
                datos.Add("fechaia", ToSQL_DateTime(FechaIndiceActividad_UTC, False))
                '   Nombre campo: Fecha de Sincronización
                datos.Add("fechasyn", ToSQL_DateTime(Fechadesincronizacion_UTC, False))
                Return datos
            End Function

            ''' <summary>
            ''' Assigns each of the 18 shared descriptors to the instance field of the same name, so
            ''' code holding a row can reach its field metadata. The shared fields are read at
            ''' construction time, so reassigning one later affects only rows created afterwards.
            ''' </summary>
            Public Sub New()
                Me.__ReferenciaDestinador = ___ReferenciaDestinador
                Me.__HoraLocal = ___HoraLocal
                Me.__AutorDelAltaTieneAccesoWeb = ___AutorDelAltaTieneAccesoWeb
                Me.__ReferenciaAutorDelAlta = ___ReferenciaAutorDelAlta
                Me.__FechaAlta_UTC = ___FechaAlta_UTC
                Me.__InformacionAdicional = ___InformacionAdicional
                '   Base Fields
                Me.__ID = ___ID
                Me.__TextoPrincipal = ___TextoPrincipal
                Me.__FechaAltaDato_UTC = ___FechaAltaDato_UTC
                Me.__FechaUltimaModificacion_UTC = ___FechaUltimaModificacion_UTC
                Me.__Eliminado = ___Eliminado
                Me.__UsuarioCreadorDelDAto = ___UsuarioCreadorDelDAto
                Me.__Seccion = ___Seccion
                Me.__Posicion = ___Posicion
                Me.__Empresa = ___Empresa
                Me.__Modificado = ___Modificado
                Me.__FechaIndiceActividad_UTC = ___FechaIndiceActividad_UTC
                Me.__Fechadesincronizacion_UTC = ___Fechadesincronizacion_UTC
            End Sub
        End Class

        ''' <summary>
        ''' Fetches main-section rows without their lists. It asks RowsGetAsync for this section's
        ''' Guid with False as the second argument, then turns each returned entry into a row.
        ''' Exceptions from the client pass through the Await to the caller. A response with no rows
        ''' yields an empty list, not Nothing.
        ''' </summary>
        Public Shared Async Function GetRowsAsync(belvevanClient As BelvevanClientC, param As RowsRequestParameters) As Task(Of List(Of mSectionsD.ParametrosDeConfiguracionDeAplicacionesD.ParametrosDeConfiguracionDeAplicacionesC))
            Dim rows As New List(Of ParametrosDeConfiguracionDeAplicacionesD.ParametrosDeConfiguracionDeAplicacionesC)
            ' The Guid comes from the key class. LoadData reads fixed literals, so the keys only
            ' match when the response is for this section.
            Dim response = Await belvevanClient.RowsGetAsync(ParametrosDeConfiguracionDeAplicacionesD.ParametrosDeConfiguracionDeAplicacionesES._SectionID, False, param)
            ' Rows is checked with IsEmpty before looping, so an empty response skips straight to
            ' returning the empty list.
            If Not response.Rows.IsEmpty Then
                For Each itemResponse In response.Rows
                    ' Each entry's Value carries the MainRow dictionary used below. The ListRows
                    ' in the same Value are not read by this fetcher.
                    Dim dato = itemResponse.Value.MainRow
                    Dim row As New ParametrosDeConfiguracionDeAplicacionesD.ParametrosDeConfiguracionDeAplicacionesC()
                    row.LoadData(dato)
                    ' SetDataToBase runs after LoadData and receives the whole entry value, not
                    ' just the MainRow dictionary.
                    row.SetDataToBase(itemResponse.Value)
                    rows.Add(row)
                Next
            End If
            Return rows
        End Function


        ''' <summary>
        ''' Does the same fetch as GetRowsAsync but passes True as the second argument and also
        ''' reads each entry's ListRows. For each entry it builds the main row as GetRowsAsync does,
        ''' then one list-section row per list dictionary, and wraps both in the WithList container.
        ''' Results follow the enumeration order of response.Rows, and each list follows the order
        ''' of its ListRows.
        ''' </summary>
        Public Shared Async Function GetRowsWithListAsync(belvevanClient As BelvevanClientC, param As RowsRequestParameters) As Task(Of List(Of mSectionsD.ParametrosDeConfiguracionDeAplicacionesD.ParametrosDeConfiguracionDeAplicaciones_WithListC))
            Dim rows As New List(Of ParametrosDeConfiguracionDeAplicacionesD.ParametrosDeConfiguracionDeAplicaciones_WithListC)
            Dim response = Await belvevanClient.RowsGetAsync(ParametrosDeConfiguracionDeAplicacionesD.ParametrosDeConfiguracionDeAplicacionesES._SectionID, True, param)
            If Not response.Rows.IsEmpty Then
                For Each itemResponse In response.Rows
                    '   Obtiene el Row principal serializado
                    Dim dato = itemResponse.Value.MainRow
                    '   Obtiene cada uno de los Row dentro de la lista.
                    Dim datoList = itemResponse.Value.ListRows
                    '   Crea un nuevo Row C () y lo carga.
                    Dim row As New ParametrosDeConfiguracionDeAplicacionesD.ParametrosDeConfiguracionDeAplicacionesC()
                    row.LoadData(dato)
                    ' SetDataToBase runs only for the main row. The list rows built below go
                    ' through LoadData alone.
                    row.SetDataToBase(itemResponse.Value)
                    '   Crea un nuevo List que va a contener a cada uno de los Row del List(Of Row C)
                    Dim rowslist As New List(Of ParametrosDeConfiguracionDeAplicacionesListaD.ParametrosDeConfiguracionDeAplicacionesListaC)
                    ' A fresh list is created for each entry even when ListRows is empty. Every
                    ' wrapper therefore gets a non-Nothing ListRows holding zero or more rows.
                    If Not datoList.IsEmpty Then
                        For Each itemLista In datoList
                            '   Crea un nuevo Row L(Row List) y lo carga.
                            Dim rowList As New ParametrosDeConfiguracionDeAplicacionesListaD.ParametrosDeConfiguracionDeAplicacionesListaC()
                            ' List dictionaries are read with the list row class, whose custom
                            ' keys differ from the main row's. For example, Destinador is
                            ' pr_200404964033 here instead of pr_200404964025.
                            rowList.LoadData(itemLista)
                            rowslist.Add(rowList)
                        Next
                    End If
                    ' The wrapper receives this entry's row and its own newly created list, so no
                    ' two wrappers share a list.
                    rows.Add(New ParametrosDeConfiguracionDeAplicacionesD.ParametrosDeConfiguracionDeAplicaciones_WithListC(row, rowslist))
                Next
            End If
            Return rows
        End Function
    End Class
    ''' <summary>
    ''' Holds the same kind of members for the list section, whose rows point to a main-section row.
    ''' It contains identifiers, a key class, a row class and a fetcher that reads list rows on
    ''' their own, without their parent.
    ''' </summary>
    Public Class ParametrosDeConfiguracionDeAplicacionesListaD

        ''' <summary>
        ''' List section Guid as text. It differs from the main section's. The Guid field below and
        ''' the key class's _SectionID must hold the same value as this one.
        ''' </summary>
        Public Shared _SectionID As String = "96641c6a-5e07-41bf-9eb8-ca14a12f3a92"
        Public Shared _SectionIDGUID As Guid = New Guid("96641c6a-5e07-41bf-9eb8-ca14a12f3a92")

        ''' <summary>
        ''' Key class for the list section. Custom keys differ from the main section's even where
        ''' the field name is the same, while the twelve base keys are identical. Two extra keys
        ''' link each list row to its parent row.
        ''' </summary>
        Public Class ParametrosDeConfiguracionDeAplicacionesListaES
            Public Shared _SectionID As New Guid("96641c6a-5e07-41bf-9eb8-ca14a12f3a92")
            ''' <summary>
            ''' The table identifier is the main section's identifier with _e appended.
            ''' </summary>
            Public Shared _Table As String = "tpr_20040496402_e"
            '   Fields
            Public Shared ReferenciaDestinador As String = "pr_200404964033"
            Public Shared FechaAlta_UTC As String = "pr_200404964032"
            Public Shared HoraLocal As String = "pr_200404964031"
            Public Shared AutorDelAltaTieneAccesoWeb As String = "pr_200404964034"
            Public Shared ReferenciaAutorDelAlta As String = "pr_200404964029"
            ''' <summary>
            ''' ValorRelease, ValorDesarrollo and Descripcion exist only in the list section. Each
            ''' is plain text loaded with GetM_String and saved with ToSQL_String.
            ''' </summary>
            Public Shared ValorRelease As String = "pr_200404964040"
            Public Shared ValorDesarrollo As String = "pr_200404964041"
            Public Shared Descripcion As String = "pr_200404964043"
            '   Base Fields
            Public Shared ID As String = "id"
            Public Shared TextoPrincipal As String = "nombre"
            Public Shared FechaAltaDato_UTC As String = "fecha"
            Public Shared FechaUltimaModificacion_UTC As String = "fecham"
            Public Shared Eliminado As String = "eliminado"
            Public Shared UsuarioCreadorDelDAto As String = "usuarioid"
            Public Shared Seccion As String = "plantillapid"
            Public Shared Posicion As String = "posicion"
            Public Shared Empresa As String = "ubicacion"
            Public Shared Modificado As String = "modificado"
            Public Shared FechaIndiceActividad_UTC As String = "fechaia"
            Public Shared Fechadesincronizacion_UTC As String = "fechasyn"
            ''' <summary>
            ''' Key of the reference from a list row to the main-section row that contains it.
            ''' LoadData also reads it with .nombre appended to get the display text.
            ''' </summary>
            Public Shared RelacionElementoContenedorListador As String = "idrelacionlistador"
            ''' <summary>
            ''' Boolean key read into Listadoreliminado. Its descriptor has eseliminado false, so
            ''' ___Eliminado remains the only descriptor with that flag in this section.
            ''' </summary>
            Public Shared Listadoreliminado As String = "listadoreliminado"

            Public Shared FieldsByRole As New Dictionary(Of DedicatedFunctionalityE, String) From {{DedicatedFunctionalityE.DestinadorValorFinal, "pr_23"}}
        End Class
        ''' <summary>
        ''' Typed list row, built with the same four-part pattern per field as the main row class.
        ''' It adds two properties that link it to its containing main-section row, giving 22
        ''' columns against the main row's 18.
        ''' </summary>
        Public Class ParametrosDeConfiguracionDeAplicacionesListaC
            Inherits BelvevanRowBase
            Public __ReferenciaDestinador As BelvevanFieldDTO
            Public __FechaAlta_UTC As BelvevanFieldDTO
            Public __HoraLocal As BelvevanFieldDTO
            Public __AutorDelAltaTieneAccesoWeb As BelvevanFieldDTO
            Public __ReferenciaAutorDelAlta As BelvevanFieldDTO
            Public __ValorRelease As BelvevanFieldDTO
            Public __ValorDesarrollo As BelvevanFieldDTO
            Public __Descripcion As BelvevanFieldDTO
            Public __ID As BelvevanFieldDTO
            Public __TextoPrincipal As BelvevanFieldDTO
            Public __FechaAltaDato_UTC As BelvevanFieldDTO
            Public __FechaUltimaModificacion_UTC As BelvevanFieldDTO
            Public __Eliminado As BelvevanFieldDTO
            Public __UsuarioCreadorDelDAto As BelvevanFieldDTO
            Public __Seccion As BelvevanFieldDTO
            Public __Posicion As BelvevanFieldDTO
            Public __Empresa As BelvevanFieldDTO
            Public __Modificado As BelvevanFieldDTO
            Public __FechaIndiceActividad_UTC As BelvevanFieldDTO
            Public __Fechadesincronizacion_UTC As BelvevanFieldDTO
            ''' <summary>
            ''' The two linking descriptor fields exist only on list rows and, like the others, are
            ''' assigned in the constructor.
            ''' </summary>
            Public __RelacionElementoContenedorListador As BelvevanFieldDTO
            Public __Listadoreliminado As BelvevanFieldDTO
            '   Fields
            Public Shared ___ReferenciaDestinador As New BelvevanFieldDTO("{""esid"": false,""eseliminado"": false,""keyword"": ""ReferenciaDestinador"",""etiqueta"": ""Destinador"",""oculta"": false,""formato"": 9,""porubicacion"": false,""seccionrelacionada"": null,""seccionrelacionadaid"": ""relacionesindirectas"",""rol"": 0,""decimales"": ""0"",""multilinea"": false,""obligatorio"": false,""motivobloqueo"": """",""esutc"": false,""aceptasegundos"": false,""aceptacero"": true,""aceptapositivos"": true,""aceptanegativos"": true,""predefinidos_valores"": [],""predefinidos_textos"": [],""predefinidos_iconos"": [],""filtro"": {""titulo"": ""Destinador"",""descripcion"": """",""keyword"": ""ReferenciaDestinador"",""formato"": 9,""rol"": 0,""seccionrelacionada"": null,""desplegableinforme"": null,""rango"": false},""solovalorespredefinidos"": false}")
            ''' <summary>
            ''' Custom descriptors here are declared in a different order from the main class, with
            ''' FechaAlta_UTC second. LoadData and ToDic address each key by name, so the order
            ''' carries no meaning for them.
            ''' </summary>
            Public Shared ___FechaAlta_UTC As New BelvevanFieldDTO("{""esid"": false,""eseliminado"": false,""keyword"": ""FechaAlta_UTC"",""etiqueta"": ""Fecha Alta del registro"",""oculta"": false,""formato"": 6,""porubicacion"": false,""seccionrelacionada"": null,""seccionrelacionadaid"": """",""rol"": 21,""decimales"": ""0"",""multilinea"": false,""obligatorio"": true,""motivobloqueo"": """",""esutc"": true,""aceptasegundos"": true,""aceptacero"": true,""aceptapositivos"": true,""aceptanegativos"": true,""predefinidos_valores"": [],""predefinidos_textos"": [],""predefinidos_iconos"": [],""filtro"": {""titulo"": ""Fecha Alta del registro"",""descripcion"": """",""keyword"": ""FechaAlta_UTC"",""formato"": 6,""rol"": 21,""seccionrelacionada"": null,""desplegableinforme"": null,""rango"": true},""solovalorespredefinidos"": false}")
            Public Shared ___HoraLocal As New BelvevanFieldDTO("{""esid"": false,""eseliminado"": false,""keyword"": ""HoraLocal"",""etiqueta"": ""Hora local"",""oculta"": false,""formato"": 8,""porubicacion"": false,""seccionrelacionada"": null,""seccionrelacionadaid"": """",""rol"": 21,""decimales"": ""0"",""multilinea"": false,""obligatorio"": false,""motivobloqueo"": """",""esutc"": false,""aceptasegundos"": true,""aceptacero"": true,""aceptapositivos"": true,""aceptanegativos"": true,""predefinidos_valores"": [],""predefinidos_textos"": [],""predefinidos_iconos"": [],""filtro"": {""titulo"": ""Hora local"",""descripcion"": """",""keyword"": ""HoraLocal"",""formato"": 8,""rol"": 21,""seccionrelacionada"": null,""desplegableinforme"": null,""rango"": false},""solovalorespredefinidos"": false}")
            Public Shared ___AutorDelAltaTieneAccesoWeb As New BelvevanFieldDTO("{""esid"": false,""eseliminado"": false,""keyword"": ""AutorDelAltaTieneAccesoWeb"",""etiqueta"": ""Autor del alta Tiene Acceso web"",""oculta"": false,""formato"": 1,""porubicacion"": false,""seccionrelacionada"": null,""seccionrelacionadaid"": """",""rol"": 0,""decimales"": ""0"",""multilinea"": false,""obligatorio"": false,""motivobloqueo"": """",""esutc"": false,""aceptasegundos"": false,""aceptacero"": true,""aceptapositivos"": true,""aceptanegativos"": true,""predefinidos_valores"": [],""predefinidos_textos"": [],""predefinidos_iconos"": [],""filtro"": {""titulo"": ""Autor del alta Tiene Acceso web"",""descripcion"": """",""keyword"": ""AutorDelAltaTieneAccesoWeb"",""formato"": 1,""rol"": 0,""seccionrelacionada"": null,""desplegableinforme"": null,""rango"": false},""solovalorespredefinidos"": false}")
            Public Shared ___ReferenciaAutorDelAlta As New BelvevanFieldDTO("{""esid"": false,""eseliminado"": false,""keyword"": ""ReferenciaAutorDelAlta"",""etiqueta"": ""Autor del alta"",""oculta"": false,""formato"": 9,""porubicacion"": false,""seccionrelacionada"": {""id"": ""dfd2c902-56e8-4200-90da-d429ff59dcee"",""titulo"": ""Base - Entidades"",""iconoid"": ""c8115d11-a816-46e6-ab63-b1b0a8aecf3d"",""etiquetasingular"": ""Entidad"",""etiquetaplural"": ""Entidades"",""etiquetaesfemenino"": true,""contienelista"": true,""eslista"": false,""esedu"": false,""esbase"": true,""puedeagregar"": false},""seccionrelacionadaid"": ""dfd2c902-56e8-4200-90da-d429ff59dcee"",""rol"": 0,""decimales"": ""0"",""multilinea"": false,""obligatorio"": true,""motivobloqueo"": """",""esutc"": false,""aceptasegundos"": false,""aceptacero"": true,""aceptapositivos"": true,""aceptanegativos"": true,""predefinidos_valores"": [],""predefinidos_textos"": [],""predefinidos_iconos"": [],""filtro"": {""titulo"": ""Autor del alta"",""descripcion"": """",""keyword"": ""ReferenciaAutorDelAlta"",""formato"": 9,""rol"": 0,""seccionrelacionada"": null,""desplegableinforme"": null,""rango"": false},""solovalorespredefinidos"": false}")
            ''' <summary>
            ''' ValorRelease and ValorDesarrollo share the same flags and differ only in keyword and
            ''' label. Neither is multiline, and neither is required.
            ''' </summary>
            Public Shared ___ValorRelease As New BelvevanFieldDTO("{""esid"": false,""eseliminado"": false,""keyword"": ""ValorRelease"",""etiqueta"": ""Valor (Release)"",""oculta"": false,""formato"": 5,""porubicacion"": false,""seccionrelacionada"": null,""seccionrelacionadaid"": """",""rol"": 0,""decimales"": ""0"",""multilinea"": false,""obligatorio"": false,""motivobloqueo"": """",""esutc"": false,""aceptasegundos"": false,""aceptacero"": true,""aceptapositivos"": true,""aceptanegativos"": true,""predefinidos_valores"": [],""predefinidos_textos"": [],""predefinidos_iconos"": [],""filtro"": {""titulo"": ""Valor (Release)"",""descripcion"": """",""keyword"": ""ValorRelease"",""formato"": 5,""rol"": 0,""seccionrelacionada"": null,""desplegableinforme"": null,""rango"": false},""solovalorespredefinidos"": false}")
            Public Shared ___ValorDesarrollo As New BelvevanFieldDTO("{""esid"": false,""eseliminado"": false,""keyword"": ""ValorDesarrollo"",""etiqueta"": ""Valor (Desarrollo)"",""oculta"": false,""formato"": 5,""porubicacion"": false,""seccionrelacionada"": null,""seccionrelacionadaid"": """",""rol"": 0,""decimales"": ""0"",""multilinea"": false,""obligatorio"": false,""motivobloqueo"": """",""esutc"": false,""aceptasegundos"": false,""aceptacero"": true,""aceptapositivos"": true,""aceptanegativos"": true,""predefinidos_valores"": [],""predefinidos_textos"": [],""predefinidos_iconos"": [],""filtro"": {""titulo"": ""Valor (Desarrollo)"",""descripcion"": """",""keyword"": ""ValorDesarrollo"",""formato"": 5,""rol"": 0,""seccionrelacionada"": null,""desplegableinforme"": null,""rango"": false},""solovalorespredefinidos"": false}")
            ''' <summary>
            ''' Descripcion has the same multilinea and rol values as InformacionAdicional in the
            ''' main section.
            ''' </summary>
            Public Shared ___Descripcion As New BelvevanFieldDTO("{""esid"": false,""eseliminado"": false,""keyword"": ""Descripcion"",""etiqueta"": ""Descripción"",""oculta"": false,""formato"": 5,""porubicacion"": false,""seccionrelacionada"": null,""seccionrelacionadaid"": """",""rol"": 140,""decimales"": ""0"",""multilinea"": true,""obligatorio"": false,""motivobloqueo"": """",""esutc"": false,""aceptasegundos"": false,""aceptacero"": true,""aceptapositivos"": true,""aceptanegativos"": true,""predefinidos_valores"": [],""predefinidos_textos"": [],""predefinidos_iconos"": [],""filtro"": {""titulo"": ""Descripción"",""descripcion"": """",""keyword"": ""Descripcion"",""formato"": 5,""rol"": 140,""seccionrelacionada"": null,""desplegableinforme"": null,""rango"": false},""solovalorespredefinidos"": false}")
            '   Base Fields
            Public Shared ___ID As New BelvevanFieldDTO("{""esid"": true,""eseliminado"": false,""keyword"": ""ID"",""etiqueta"": ""ID"",""oculta"": false,""formato"": 9,""porubicacion"": false,""seccionrelacionada"": {""id"": ""96641c6a-5e07-41bf-9eb8-ca14a12f3a92"",""titulo"": ""Lista - Parámetros de configuración de aplicaciones"",""iconoid"": """",""etiquetasingular"": ""Parámetro de configuración de aplicación"",""etiquetaplural"": ""Parámetros de configuración de aplicaciones"",""etiquetaesfemenino"": false,""contienelista"": false,""eslista"": true,""esedu"": false,""esbase"": false,""puedeagregar"": false},""seccionrelacionadaid"": ""96641c6a-5e07-41bf-9eb8-ca14a12f3a92"",""rol"": 0,""decimales"": ""22"",""multilinea"": false,""obligatorio"": false,""motivobloqueo"": """",""esutc"": false,""aceptasegundos"": false,""aceptacero"": true,""aceptapositivos"": true,""aceptanegativos"": true,""predefinidos_valores"": [],""predefinidos_textos"": [],""predefinidos_iconos"": [],""filtro"": {""titulo"": ""ID"",""descripcion"": """",""keyword"": ""ID"",""formato"": 9,""rol"": 0,""seccionrelacionada"": null,""desplegableinforme"": null,""rango"": false},""solovalorespredefinidos"": false}")
            ''' <summary>
            ''' Uses the same nombre base key as the main section, but the label here is Parámetro,
            ''' both in this JSON and in the DisplayName attribute.
            ''' </summary>
            Public Shared ___TextoPrincipal As New BelvevanFieldDTO("{""esid"": false,""eseliminado"": false,""keyword"": ""TextoPrincipal"",""etiqueta"": ""Parámetro"",""oculta"": false,""formato"": 5,""porubicacion"": false,""seccionrelacionada"": null,""seccionrelacionadaid"": """",""rol"": 0,""decimales"": ""22"",""multilinea"": false,""obligatorio"": false,""motivobloqueo"": """",""esutc"": false,""aceptasegundos"": false,""aceptacero"": true,""aceptapositivos"": true,""aceptanegativos"": true,""predefinidos_valores"": [],""predefinidos_textos"": [],""predefinidos_iconos"": [],""filtro"": {""titulo"": ""Parámetro"",""descripcion"": """",""keyword"": ""TextoPrincipal"",""formato"": 5,""rol"": 0,""seccionrelacionada"": null,""desplegableinforme"": null,""rango"": false},""solovalorespredefinidos"": false}")
            Public Shared ___FechaAltaDato_UTC As New BelvevanFieldDTO("{""esid"": false,""eseliminado"": false,""keyword"": ""FechaAltaDato_UTC"",""etiqueta"": ""Fecha Alta Dato"",""oculta"": false,""formato"": 6,""porubicacion"": false,""seccionrelacionada"": null,""seccionrelacionadaid"": """",""rol"": 0,""decimales"": ""22"",""multilinea"": false,""obligatorio"": false,""motivobloqueo"": """",""esutc"": true,""aceptasegundos"": true,""aceptacero"": true,""aceptapositivos"": true,""aceptanegativos"": true,""predefinidos_valores"": [],""predefinidos_textos"": [],""predefinidos_iconos"": [],""filtro"": {""titulo"": ""Fecha Alta Dato"",""descripcion"": """",""keyword"": ""FechaAltaDato_UTC"",""formato"": 6,""rol"": 21,""seccionrelacionada"": null,""desplegableinforme"": null,""rango"": true},""solovalorespredefinidos"": false}")
            Public Shared ___FechaUltimaModificacion_UTC As New BelvevanFieldDTO("{""esid"": false,""eseliminado"": false,""keyword"": ""FechaUltimaModificacion_UTC"",""etiqueta"": ""Editado"",""oculta"": false,""formato"": 6,""porubicacion"": false,""seccionrelacionada"": null,""seccionrelacionadaid"": """",""rol"": 0,""decimales"": ""22"",""multilinea"": false,""obligatorio"": false,""motivobloqueo"": """",""esutc"": true,""aceptasegundos"": true,""aceptacero"": true,""aceptapositivos"": true,""aceptanegativos"": true,""predefinidos_valores"": [],""predefinidos_textos"": [],""predefinidos_iconos"": [],""filtro"": {""titulo"": ""Editado"",""descripcion"": """",""keyword"": ""FechaUltimaModificacion_UTC"",""formato"": 6,""rol"": 21,""seccionrelacionada"": null,""desplegableinforme"": null,""rango"": true},""solovalorespredefinidos"": false}")
            Public Shared ___Eliminado As New BelvevanFieldDTO("{""esid"": false,""eseliminado"": true,""keyword"": ""Eliminado"",""etiqueta"": ""Eliminado"",""oculta"": false,""formato"": 1,""porubicacion"": false,""seccionrelacionada"": null,""seccionrelacionadaid"": """",""rol"": 0,""decimales"": ""22"",""multilinea"": false,""obligatorio"": false,""motivobloqueo"": """",""esutc"": false,""aceptasegundos"": false,""aceptacero"": true,""aceptapositivos"": true,""aceptanegativos"": true,""predefinidos_valores"": [],""predefinidos_textos"": [],""predefinidos_iconos"": [],""filtro"": {""titulo"": ""Eliminado"",""descripcion"": """",""keyword"": ""Eliminado"",""formato"": 1,""rol"": 0,""seccionrelacionada"": null,""desplegableinforme"": null,""rango"": false},""solovalorespredefinidos"": false}")
            Public Shared ___UsuarioCreadorDelDAto As New BelvevanFieldDTO("{""esid"": false,""eseliminado"": false,""keyword"": ""UsuarioCreadorDelDAto"",""etiqueta"": ""Usuario Creador del dato"",""oculta"": false,""formato"": 9,""porubicacion"": false,""seccionrelacionada"": {""id"": ""dfd2c902-56e8-4200-90da-d429ff59dcee"",""titulo"": ""Base - Entidades"",""iconoid"": ""c8115d11-a816-46e6-ab63-b1b0a8aecf3d"",""etiquetasingular"": ""Entidad"",""etiquetaplural"": ""Entidades"",""etiquetaesfemenino"": true,""contienelista"": true,""eslista"": false,""esedu"": false,""esbase"": true,""puedeagregar"": false},""seccionrelacionadaid"": ""dfd2c902-56e8-4200-90da-d429ff59dcee"",""rol"": 0,""decimales"": ""22"",""multilinea"": false,""obligatorio"": false,""motivobloqueo"": """",""esutc"": false,""aceptasegundos"": false,""aceptacero"": true,""aceptapositivos"": true,""aceptanegativos"": true,""predefinidos_valores"": [],""predefinidos_textos"": [],""predefinidos_iconos"": [],""filtro"": {""titulo"": ""Usuario Creador del dato"",""descripcion"": """",""keyword"": ""UsuarioCreadorDelDAto"",""formato"": 9,""rol"": 0,""seccionrelacionada"": null,""desplegableinforme"": null,""rango"": false},""solovalorespredefinidos"": false}")
            Public Shared ___Seccion As New BelvevanFieldDTO("{""esid"": false,""eseliminado"": false,""keyword"": ""Seccion"",""etiqueta"": ""Sección (Relación Sistema)"",""oculta"": false,""formato"": 9,""porubicacion"": false,""seccionrelacionada"": null,""seccionrelacionadaid"": ""plantillasp"",""rol"": 0,""decimales"": ""22"",""multilinea"": false,""obligatorio"": true,""motivobloqueo"": """",""esutc"": false,""aceptasegundos"": false,""aceptacero"": true,""aceptapositivos"": true,""aceptanegativos"": true,""predefinidos_valores"": [],""predefinidos_textos"": [],""predefinidos_iconos"": [],""filtro"": {""titulo"": ""Sección (Relación Sistema)"",""descripcion"": """",""keyword"": ""Seccion"",""formato"": 9,""rol"": 0,""seccionrelacionada"": null,""desplegableinforme"": null,""rango"": false},""solovalorespredefinidos"": false}")
            Public Shared ___Posicion As New BelvevanFieldDTO("{""esid"": false,""eseliminado"": false,""keyword"": ""Posicion"",""etiqueta"": ""Posición (Orden)"",""oculta"": false,""formato"": 3,""porubicacion"": false,""seccionrelacionada"": null,""seccionrelacionadaid"": """",""rol"": 0,""decimales"": ""22"",""multilinea"": false,""obligatorio"": false,""motivobloqueo"": """",""esutc"": false,""aceptasegundos"": false,""aceptacero"": true,""aceptapositivos"": true,""aceptanegativos"": true,""predefinidos_valores"": [],""predefinidos_textos"": [],""predefinidos_iconos"": [],""filtro"": {""titulo"": ""Posición (Orden)"",""descripcion"": """",""keyword"": ""Posicion"",""formato"": 3,""rol"": 0,""seccionrelacionada"": null,""desplegableinforme"": null,""rango"": false},""solovalorespredefinidos"": false}")
            Public Shared ___Empresa As New BelvevanFieldDTO("{""esid"": false,""eseliminado"": false,""keyword"": ""Empresa"",""etiqueta"": ""Empresa"",""oculta"": false,""formato"": 9,""porubicacion"": false,""seccionrelacionada"": {""id"": ""8bcba7c2-11b2-4f81-a7a7-35f65de8aa51"",""titulo"": ""Empresas administradas"",""iconoid"": ""b788149e-1c15-4807-9a25-72adf3333e5b"",""etiquetasingular"": ""Empresa administrada"",""etiquetaplural"": ""Empresas administradas"",""etiquetaesfemenino"": true,""contienelista"": false,""eslista"": false,""esedu"": false,""esbase"": false,""puedeagregar"": false},""seccionrelacionadaid"": ""8bcba7c2-11b2-4f81-a7a7-35f65de8aa51"",""rol"": 0,""decimales"": ""22"",""multilinea"": false,""obligatorio"": false,""motivobloqueo"": """",""esutc"": false,""aceptasegundos"": false,""aceptacero"": true,""aceptapositivos"": true,""aceptanegativos"": true,""predefinidos_valores"": [],""predefinidos_textos"": [],""predefinidos_iconos"": [],""filtro"": {""titulo"": ""Empresa"",""descripcion"": """",""keyword"": ""Empresa"",""formato"": 9,""rol"": 0,""seccionrelacionada"": null,""desplegableinforme"": null,""rango"": false},""solovalorespredefinidos"": false}")
            Public Shared ___Modificado As New BelvevanFieldDTO("{""esid"": false,""eseliminado"": false,""keyword"": ""Modificado"",""etiqueta"": ""Modificado"",""oculta"": false,""formato"": 1,""porubicacion"": false,""seccionrelacionada"": null,""seccionrelacionadaid"": """",""rol"": 0,""decimales"": ""22"",""multilinea"": false,""obligatorio"": false,""motivobloqueo"": """",""esutc"": false,""aceptasegundos"": false,""aceptacero"": true,""aceptapositivos"": true,""aceptanegativos"": true,""predefinidos_valores"": [],""predefinidos_textos"": [],""predefinidos_iconos"": [],""filtro"": {""titulo"": ""Modificado"",""descripcion"": """",""keyword"": ""Modificado"",""formato"": 1,""rol"": 0,""seccionrelacionada"": null,""desplegableinforme"": null,""rango"": false},""solovalorespredefinidos"": false}")
            Public Shared ___FechaIndiceActividad_UTC As New BelvevanFieldDTO("{""esid"": false,""eseliminado"": false,""keyword"": ""FechaIndiceActividad_UTC"",""etiqueta"": ""Fecha Indice Actividad"",""oculta"": false,""formato"": 6,""porubicacion"": false,""seccionrelacionada"": null,""seccionrelacionadaid"": """",""rol"": 0,""decimales"": ""22"",""multilinea"": false,""obligatorio"": false,""motivobloqueo"": """",""esutc"": true,""aceptasegundos"": true,""aceptacero"": true,""aceptapositivos"": true,""aceptanegativos"": true,""predefinidos_valores"": [],""predefinidos_textos"": [],""predefinidos_iconos"": [],""filtro"": {""titulo"": ""Fecha Indice Actividad"",""descripcion"": """",""keyword"": ""FechaIndiceActividad_UTC"",""formato"": 6,""rol"": 21,""seccionrelacionada"": null,""desplegableinforme"": null,""rango"": true},""solovalorespredefinidos"": false}")
            Public Shared ___Fechadesincronizacion_UTC As New BelvevanFieldDTO("{""esid"": false,""eseliminado"": false,""keyword"": ""Fechadesincronizacion_UTC"",""etiqueta"": ""Fecha de Sincronización"",""oculta"": false,""formato"": 6,""porubicacion"": false,""seccionrelacionada"": null,""seccionrelacionadaid"": """",""rol"": 0,""decimales"": ""22"",""multilinea"": false,""obligatorio"": false,""motivobloqueo"": """",""esutc"": true,""aceptasegundos"": true,""aceptacero"": true,""aceptapositivos"": true,""aceptanegativos"": true,""predefinidos_valores"": [],""predefinidos_textos"": [],""predefinidos_iconos"": [],""filtro"": {""titulo"": ""Fecha de Sincronización"",""descripcion"": """",""keyword"": ""Fechadesincronizacion_UTC"",""formato"": 6,""rol"": 21,""seccionrelacionada"": null,""desplegableinforme"": null,""rango"": true},""solovalorespredefinidos"": false}")
            ''' <summary>
            ''' Points at the main section: both seccionrelacionada.id and seccionrelacionadaid
            ''' equal the main section's Guid. Obligatorio is true, marking the parent link as
            ''' required.
            ''' </summary>
            Public Shared ___RelacionElementoContenedorListador As New BelvevanFieldDTO("{""esid"": false,""eseliminado"": false,""keyword"": ""RelacionElementoContenedorListador"",""etiqueta"": ""Parámetro de configuración de aplicación (Listador) (Relación)"",""oculta"": false,""formato"": 9,""porubicacion"": false,""seccionrelacionada"": {""id"": ""950885ca-66b9-4705-90b0-caec5f2228d1"",""titulo"": ""Parámetros de configuración de aplicaciones"",""iconoid"": ""d1e3bcdd-ea0c-4c4e-a3dd-05ae8ae8e2fd"",""etiquetasingular"": ""Parámetro de configuración de aplicación"",""etiquetaplural"": ""Parámetros de configuración de aplicaciones"",""etiquetaesfemenino"": false,""contienelista"": true,""eslista"": false,""esedu"": false,""esbase"": false,""puedeagregar"": false},""seccionrelacionadaid"": ""950885ca-66b9-4705-90b0-caec5f2228d1"",""rol"": 0,""decimales"": ""22"",""multilinea"": false,""obligatorio"": true,""motivobloqueo"": """",""esutc"": false,""aceptasegundos"": false,""aceptacero"": true,""aceptapositivos"": true,""aceptanegativos"": true,""predefinidos_valores"": [],""predefinidos_textos"": [],""predefinidos_iconos"": [],""filtro"": {""titulo"": ""Parámetro de configuración de aplicación (Listador) (Relación)"",""descripcion"": """",""keyword"": ""RelacionElementoContenedorListador"",""formato"": 9,""rol"": 0,""seccionrelacionada"": null,""desplegableinforme"": null,""rango"": false},""solovalorespredefinidos"": false}")
            Public Shared ___Listadoreliminado As New BelvevanFieldDTO("{""esid"": false,""eseliminado"": false,""keyword"": ""Listadoreliminado"",""etiqueta"": ""Parámetro de configuración de aplicación (Listador) Eliminadoo *"",""oculta"": false,""formato"": 1,""porubicacion"": false,""seccionrelacionada"": null,""seccionrelacionadaid"": """",""rol"": 0,""decimales"": ""22"",""multilinea"": false,""obligatorio"": false,""motivobloqueo"": """",""esutc"": false,""aceptasegundos"": false,""aceptacero"": true,""aceptapositivos"": true,""aceptanegativos"": true,""predefinidos_valores"": [],""predefinidos_textos"": [],""predefinidos_iconos"": [],""filtro"": {""titulo"": ""Parámetro de configuración de aplicación (Listador) Eliminadoo *"",""descripcion"": """",""keyword"": ""Listadoreliminado"",""formato"": 1,""rol"": 0,""seccionrelacionada"": null,""desplegableinforme"": null,""rango"": false},""solovalorespredefinidos"": false}")
            '   Properties
            <ComponentModel.DisplayName("Destinador")>
            Public Property ReferenciaDestinador As BelvevanBasicInformation
            <ComponentModel.DisplayName("Fecha Alta del registro")>
            Public Property FechaAlta_UTC As Date?
            <ComponentModel.DisplayName("Hora local")>
            Public Property HoraLocal As Date?
            <ComponentModel.DisplayName("Autor del alta Tiene Acceso web")>
            Public Property AutorDelAltaTieneAccesoWeb As Boolean
            <ComponentModel.DisplayName("Autor del alta")>
            Public Property ReferenciaAutorDelAlta As BelvevanBasicInformation
            ''' <summary>
            ''' Plain text properties start as Nothing on a new row. ToDic passes that Nothing to
            ''' ToSQL_String unchanged.
            ''' </summary>
            <ComponentModel.DisplayName("Valor (Release)")>
            Public Property ValorRelease As String
            <ComponentModel.DisplayName("Valor (Desarrollo)")>
            Public Property ValorDesarrollo As String
            <ComponentModel.DisplayName("Descripción")>
            Public Property Descripcion As String
            '   Base properties
            <ComponentModel.ReadOnly(True)>
            <ComponentModel.DisplayName("ID")>
            Public Property ID As Guid
            <ComponentModel.DisplayName("Parámetro")>
            Public Property TextoPrincipal As String
            <ComponentModel.ReadOnly(True)>
            <ComponentModel.DisplayName("Fecha Alta Dato")>
            Public Property FechaAltaDato_UTC As Date
            <ComponentModel.ReadOnly(True)>
            <ComponentModel.DisplayName("Editado")>
            Public Property FechaUltimaModificacion_UTC As Date
            <ComponentModel.ReadOnly(True)>
            <ComponentModel.DisplayName("Eliminado")>
            Public Property Eliminado As Boolean
            <ComponentModel.ReadOnly(True)>
            <ComponentModel.DisplayName("Usuario Creador del dato")>
            Public Property UsuarioCreadorDelDAto As BelvevanBasicInformation
            <ComponentModel.DisplayName("Sección (Relación Sistema)")>
            Public Property Seccion As BelvevanBasicInformation
            <ComponentModel.DisplayName("Posición (Orden)")>
            Public Property Posicion As Decimal
            <ComponentModel.ReadOnly(True)>
            <ComponentModel.DisplayName("Empresa")>
            Public Property Empresa As BelvevanBasicInformation
            <ComponentModel.ReadOnly(True)>
            <ComponentModel.DisplayName("Modificado")>
            Public Property Modificado As Boolean
            <ComponentModel.ReadOnly(True)>
            <ComponentModel.DisplayName("Fecha Indice Actividad")>
            Public Property FechaIndiceActividad_UTC As Date
            <ComponentModel.ReadOnly(True)>
            <ComponentModel.DisplayName("Fecha de Sincronización")>
            Public Property Fechadesincronizacion_UTC As Date
            ''' <summary>
            ''' Read-only in designers. LoadData fills it from idrelacionlistador, and ToDic writes
            ''' back only the parent's Id.
            ''' </summary>
            <ComponentModel.ReadOnly(True)>
            <ComponentModel.DisplayName("Parámetro de configuración de aplicación (Listador) (Relación)")>
            Public Property RelacionElementoContenedorListador As BelvevanBasicInformation
            ''' <summary>
            ''' Unlike Eliminado, this Boolean carries no ReadOnly attribute, so editors that honour
            ''' the attribute allow changing it.
            ''' </summary>
            <ComponentModel.DisplayName("Parámetro de configuración de aplicación (Listador) Eliminadoo *")>
            Public Property Listadoreliminado As Boolean

            ''' <summary>
            ''' Mirrors the main row's LoadData for the list keys. It reads 22 values, plus a second
            ''' entry under key plus .nombre for each of the six reference properties. Each
            ''' reference gets a newly built BelvevanBasicInformation whatever the dictionary holds.
            ''' After loading, none is Nothing and ToDic takes the Id branch for all six.
            ''' </summary>
            Public Overrides Sub LoadData(_Datos As Dictionary(Of String, String))
                ' Example: the dictionary holds a Guid under pr_200404964033 and a name under
                ' pr_200404964033.nombre, so ReferenciaDestinador gets both. The main-section key
                ' ending in 025 is not read here.
                Me.ReferenciaDestinador = New BelvevanBasicInformation(_Datos.GetM_Guid("pr_200404964033"), _Datos.GetM_String("pr_200404964033.nombre"))
                ' Reads are independent lookups by key, so listing FechaAlta_UTC before HoraLocal
                ' here, unlike the main row, has no effect.
                Me.FechaAlta_UTC = _Datos.GetM_DateTime_Nullable("pr_200404964032")
                Me.HoraLocal = _Datos.GetM_Time_Nullable("pr_200404964031")
                Me.AutorDelAltaTieneAccesoWeb = _Datos.GetM_Boolean("pr_200404964034")
                Me.ReferenciaAutorDelAlta = New BelvevanBasicInformation(_Datos.GetM_Guid("pr_200404964029"), _Datos.GetM_String("pr_200404964029.nombre"))
                Me.ValorRelease = _Datos.GetM_String("pr_200404964040")
                Me.ValorDesarrollo = _Datos.GetM_String("pr_200404964041")
                Me.Descripcion = _Datos.GetM_String("pr_200404964043")
                '   BaseFields
                Me.ID = _Datos.GetM_Guid("id")
                Me.TextoPrincipal = _Datos.GetM_String("nombre")
                Me.FechaAltaDato_UTC = _Datos.GetM_DateTime("fecha")
                Me.FechaUltimaModificacion_UTC = _Datos.GetM_DateTime("fecham")
                Me.Eliminado = _Datos.GetM_Boolean("eliminado")
                Me.UsuarioCreadorDelDAto = New BelvevanBasicInformation(_Datos.GetM_Guid("usuarioid"), _Datos.GetM_String("usuarioid.nombre"))
                Me.Seccion = New BelvevanBasicInformation(_Datos.GetM_Guid("plantillapid"), _Datos.GetM_String("plantillapid.nombre"))
                Me.Posicion = _Datos.GetM_Decimal("posicion")
                Me.Empresa = New BelvevanBasicInformation(_Datos.GetM_Guid("ubicacion"), _Datos.GetM_String("ubicacion.nombre"))
                Me.Modificado = _Datos.GetM_Boolean("modificado")
                Me.FechaIndiceActividad_UTC = _Datos.GetM_DateTime("fechaia")
                Me.Fechadesincronizacion_UTC = _Datos.GetM_DateTime("fechasyn")
                ' idrelacionlistador identifies the parent main-section row. GetRowsWithListAsync
                ' does not set this property, so its value comes only from the list dictionary.
                Me.RelacionElementoContenedorListador = New BelvevanBasicInformation(_Datos.GetM_Guid("idrelacionlistador"), _Datos.GetM_String("idrelacionlistador.nombre"))
                Me.Listadoreliminado = _Datos.GetM_Boolean("listadoreliminado")
            End Sub
            ''' <summary>
            ''' Writes 22 entries: eight custom keys, twelve base keys, then the parent link and its
            ''' Boolean. The six references use the same guard as the main row, writing their Id or
            ''' an empty string when Nothing.
            ''' </summary>
            Public Overrides Function ToDic() As Dictionary(Of String, String)
                Dim datos As New Dictionary(Of String, String)
                '   Fields
                '   Nombre campo: Destinador
                If ReferenciaDestinador IsNot Nothing Then
                    datos.Add("pr_200404964033", STR(ReferenciaDestinador.Id))
                Else
                    datos.Add("pr_200404964033", "")
                End If
                '   Nombre campo: Fecha Alta del registro
                datos.Add("pr_200404964032", ToSQL_DateTime_Nullable(FechaAlta_UTC, False))
                '   Nombre campo: Hora local
                datos.Add("pr_200404964031", ToSQL_Time_Nullable(HoraLocal, False))
                '   Nombre campo: Autor del alta Tiene Acceso web
                datos.Add("pr_200404964034", ToSQL_Boolean(AutorDelAltaTieneAccesoWeb, False))
                '   Nombre campo: Autor del alta
                If ReferenciaAutorDelAlta IsNot Nothing Then
                    datos.Add("pr_200404964029", STR(ReferenciaAutorDelAlta.Id))
                Else
                    datos.Add("pr_200404964029", "")
                End If
                '   Nombre campo: Valor (Release)
                datos.Add("pr_200404964040", ToSQL_String(ValorRelease, False))
                '   Nombre campo: Valor (Desarrollo)
                datos.Add("pr_200404964041", ToSQL_String(ValorDesarrollo, False))
                '   Nombre campo: Descripción
                datos.Add("pr_200404964043", ToSQL_String(Descripcion, False))
                '   Base Fields
                '   Nombre campo: ID
                datos.Add("id", ToSQL_Guid(ID, False))
                '   Nombre campo: Parámetro
                datos.Add("nombre", ToSQL_String(TextoPrincipal, False))
                '   Nombre campo: Fecha Alta Dato
                datos.Add("fecha", ToSQL_DateTime(FechaAltaDato_UTC, False))
                '   Nombre campo: Editado
                datos.Add("fecham", ToSQL_DateTime(FechaUltimaModificacion_UTC, False))
                '   Nombre campo: Eliminado
                datos.Add("eliminado", ToSQL_Boolean(Eliminado, False))
                '   Nombre campo: Usuario Creador del dato
                If UsuarioCreadorDelDAto IsNot Nothing Then
                    datos.Add("usuarioid", STR(UsuarioCreadorDelDAto.Id))
                Else
                    datos.Add("usuarioid", "")
                End If
                '   Nombre campo: Sección (Relación Sistema)
                If Seccion IsNot Nothing Then
                    datos.Add("plantillapid", STR(Seccion.Id))
                Else
                    datos.Add("plantillapid", "")
                End If
                '   Nombre campo: Posición (Orden)
                datos.Add("posicion", ToSQL_Decimal(Posicion, False))
                '   Nombre campo: Empresa
                If Empresa IsNot Nothing Then
                    datos.Add("ubicacion", STR(Empresa.Id))
                Else
                    datos.Add("ubicacion", "")
                End If
                '   Nombre campo: Modificado
                datos.Add("modificado", ToSQL_Boolean(Modificado, False))
                '   Nombre campo: Fecha Indice Actividad
                datos.Add("fechaia", ToSQL_DateTime(FechaIndiceActividad_UTC, False))
                '   Nombre campo: Fecha de Sincronización
                datos.Add("fechasyn", ToSQL_DateTime(Fechadesincronizacion_UTC, False))
                '   Nombre campo: Parámetro de configuración de aplicación (Listador) (Relación)
                If RelacionElementoContenedorListador IsNot Nothing Then
                    ' The parent link is saved as the parent's Id only. Its display name, loaded
                    ' from idrelacionlistador.nombre, is not written.
                    datos.Add("idrelacionlistador", STR(RelacionElementoContenedorListador.Id))
                Else
                    datos.Add("idrelacionlistador", "")
                End If
                '   Nombre campo: Parámetro de configuración de aplicación (Listador) Eliminadoo *
                datos.Add("listadoreliminado", ToSQL_Boolean(Listadoreliminado, False))
                Return datos
            End Function

            ''' <summary>
            ''' Assigns the 22 shared descriptors to their instance fields, as the main row's
            ''' constructor does for its 18.
            ''' </summary>
            Public Sub New()
                Me.__ReferenciaDestinador = ___ReferenciaDestinador
                Me.__FechaAlta_UTC = ___FechaAlta_UTC
                Me.__HoraLocal = ___HoraLocal
                Me.__AutorDelAltaTieneAccesoWeb = ___AutorDelAltaTieneAccesoWeb
                Me.__ReferenciaAutorDelAlta = ___ReferenciaAutorDelAlta
                Me.__ValorRelease = ___ValorRelease
                Me.__ValorDesarrollo = ___ValorDesarrollo
                Me.__Descripcion = ___Descripcion
                '   Base Fields
                Me.__ID = ___ID
                Me.__TextoPrincipal = ___TextoPrincipal
                Me.__FechaAltaDato_UTC = ___FechaAltaDato_UTC
                Me.__FechaUltimaModificacion_UTC = ___FechaUltimaModificacion_UTC
                Me.__Eliminado = ___Eliminado
                Me.__UsuarioCreadorDelDAto = ___UsuarioCreadorDelDAto
                Me.__Seccion = ___Seccion
                Me.__Posicion = ___Posicion
                Me.__Empresa = ___Empresa
                Me.__Modificado = ___Modificado
                Me.__FechaIndiceActividad_UTC = ___FechaIndiceActividad_UTC
                Me.__Fechadesincronizacion_UTC = ___Fechadesincronizacion_UTC
                Me.__RelacionElementoContenedorListador = ___RelacionElementoContenedorListador
                Me.__Listadoreliminado = ___Listadoreliminado
            End Sub
        End Class

        ''' <summary>
        ''' Fetches list-section rows on their own, using the list section's Guid with False as the
        ''' second argument. It builds each row with LoadData and then SetDataToBase. Unlike the
        ''' list rows inside GetRowsWithListAsync, these get SetDataToBase. They come back without a
        ''' wrapper; the parent is known only through RelacionElementoContenedorListador.
        ''' </summary>
        Public Shared Async Function GetRowsAsync(belvevanClient As BelvevanClientC, param As RowsRequestParameters) As Task(Of List(Of mSectionsD.ParametrosDeConfiguracionDeAplicacionesListaD.ParametrosDeConfiguracionDeAplicacionesListaC))
            Dim rows As New List(Of ParametrosDeConfiguracionDeAplicacionesListaD.ParametrosDeConfiguracionDeAplicacionesListaC)
            ' Uses the list key class's Guid, not the main section's, so the returned dictionaries
            ' match the list keys that LoadData reads.
            Dim response = Await belvevanClient.RowsGetAsync(ParametrosDeConfiguracionDeAplicacionesListaD.ParametrosDeConfiguracionDeAplicacionesListaES._SectionID, False, param)
            If Not response.Rows.IsEmpty Then
                For Each itemResponse In response.Rows
                    Dim dato = itemResponse.Value.MainRow
                    Dim row As New ParametrosDeConfiguracionDeAplicacionesListaD.ParametrosDeConfiguracionDeAplicacionesListaC()
                    row.LoadData(dato)
                    row.SetDataToBase(itemResponse.Value)
                    rows.Add(row)
                Next
            End If
            ' Returns the list created at the start, which is empty when the response had no rows.
            Return rows
        End Function


    End Class
End Class
