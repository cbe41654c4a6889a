' Turns a JSON description of a virtual form into an in-memory model: one main FormDetail, a
' dictionary of list FormDetails keyed by token, optional data-flow parent and children, and
' metadata strings. Each FormDetail holds tabs of controls, containers and buttons, plus
' annotations, a list grid, print templates and dialog lists, and child objects keep a back
' reference to their FormDetail or VirtualFormDTO. Edits are made by building copies:
' Control.WithValue feeds Tab.WithUpdatedControl, then FormDetail.WithTab, then
' VirtualFormDTO.WithUpdatedForm, each returning a new object that shares the untouched parts.
' Each control keeps the value it was loaded with in server_Value, which the comparison and
' value-export methods read alongside the current Value. Dispose methods walk the tree top down
' and drop the back references.
Imports System.Drawing
Imports System.Text.Json

''' <summary>
''' Root of the model. Instances come either from the JSON constructor, which fills DataFlowParent
''' and DataFlowChilds, or from the copy constructor used by WithUpdatedForm, which sets neither and
''' also leaves Aviso and TimeZone unset.
''' </summary>
Public Class VirtualFormDTO

    ''' <summary>
    ''' Disposes the whole tree under this object and sets each reference to Nothing, so later calls
    ''' such as GetAllValuesSync or HashContent meet a null MainForm or ListForms. On Error Resume
    ''' Next lets one failing Dispose be skipped while the rest of the cleanup still runs. Copies
    ''' made by WithUpdatedForm hold the same FormDetail instances, so disposing either object
    ''' disposes forms the other still uses.
    ''' </summary>
    Public Sub Dispose()
        On Error Resume Next

        If MainForm IsNot Nothing Then
            MainForm.Dispose()
            MainForm = Nothing
        End If
        If ListForms IsNot Nothing Then
            For Each item In ListForms
                item.Value.Dispose()
            Next
            ListForms.Clear()
            ListForms = Nothing
        End If
        If DataFlowChilds IsNot Nothing Then
            For Each item In DataFlowChilds
                item.Dispose()
            Next
            DataFlowChilds.Clear()
            DataFlowChilds = Nothing
        End If
        If DataFlowParent IsNot Nothing Then
            DataFlowParent?.Dispose()
            DataFlowParent = Nothing
        End If
    End Sub

    Public Event ReOpen()

    'metadata
    Public Property fechaautodestruccion As String
    Public Property fechaapertura As String
    Public Property cuentasolicitudes As String
    Public Property Aviso As String
    Public Property TimeZone As String
    Public Property Token As String
    Public Property Title As String
    Public Property Icon As String

    ''' <summary>
    ''' Copies the eight metadata strings from x onto this object and leaves MainForm, ListForms and
    ''' the data-flow objects alone. It is how Aviso and TimeZone can be carried over to a copy from
    ''' WithUpdatedForm, since that constructor does not set them.
    ''' </summary>
    Public Sub CopyMetadataFrom(x As VirtualFormDTO)
        Me.fechaautodestruccion = x.fechaautodestruccion
        Me.fechaapertura = x.fechaapertura
        Me.cuentasolicitudes = x.cuentasolicitudes
        Me.Aviso = x.Aviso
        Me.TimeZone = x.TimeZone
        Me.Token = x.Token
        Me.Title = x.Title
        Me.Icon = x.Icon
    End Sub

    'BODY
    Public Property MainForm As FormDetail
    ''' <summary>
    ''' Keyed by each list form's Token. The JSON constructor fills it before building MainForm,
    ''' because ListItem rows look their forms up here.
    ''' </summary>
    Public Property ListForms As New Dictionary(Of String, FormDetail)
    ''' <summary>
    ''' Starts as an empty list, so Count and loops over it work without a null check until Dispose
    ''' sets it to Nothing.
    ''' </summary>
    Public Property DataFlowChilds As New List(Of DataFlowChildDTO)
    Public Property DataFlowParent As DataFlowParentDTO

    'basicos
    Public ReadOnly Property RowExists As Boolean
        Get
            ' True when MainForm.RowID fails the IsGUID test; reading it with MainForm set to
            ' Nothing throws a NullReferenceException. HasChanged applies the same test to every
            ' form.
            Return Not MainForm.RowID.IsGUID
        End Get
    End Property
#Region "Tabs"
    ''' <summary>
    ''' One tab of a form: its size, containers and buttons keyed by token, and an ordered control
    ''' list. All its data is read-only, so a changed control goes in by building a new Tab through
    ''' WithUpdatedControl.
    ''' </summary>
    Public Class Tab

        ''' <summary>
        ''' Disposes and clears this tab's own collections and drops the form link. The Container
        ''' and ControlButton objects are the same instances held by any Tab built from this one by
        ''' WithUpdatedControl, so those copies see them disposed, though their own dictionaries
        ''' stay filled.
        ''' </summary>
        Public Sub Dispose()
            On Error Resume Next

            If Controls.IsNotEmpty Then
                For Each item In Controls
                    item.Dispose()
                Next
                Controls.Clear()
            End If
            If Containers.IsNotEmpty Then
                For Each item In Containers.Values
                    item.Dispose()
                Next
                Containers.Clear()
            End If
            If Buttons.IsNotEmpty Then
                For Each item In Buttons.Values
                    item.Dispose()
                Next
                Buttons.Clear()
            End If
            ParentForm = Nothing
        End Sub

        Public ReadOnly Property TabToken As String
        Public ReadOnly Property TabName As String
        Public ReadOnly Property Height As Integer
        Public ReadOnly Property Width As Integer
        Public ReadOnly Property Containers As Dictionary(Of String, Container)
        Public ReadOnly Property Controls As List(Of Control)
        Public ReadOnly Property Buttons As Dictionary(Of String, ControlButton)
        Public ReadOnly Property IsMain As Boolean

        ''' <summary>
        ''' Set only by the JSON constructor; a Tab built by the positional constructor, including
        ''' every WithUpdatedControl result, has ParentForm Nothing.
        ''' </summary>
        Public ParentForm As FormDetail

        Public Overrides Function ToString() As String
            Return $"Tab [Name: {TabName}]"
        End Function

        ''' <summary>
        ''' Returns a new Tab whose control list has every control with updatedControl's Token
        ''' replaced by it, keeping list order; with no match the copy holds the same controls. The
        ''' constructor copies the dictionaries, but the Container and ControlButton objects inside
        ''' are the same instances. The result goes into a form through FormDetail.WithTab.
        ''' </summary>
        Public Function WithUpdatedControl(updatedControl As Control) As Tab
            Dim newControls As New List(Of Control)()

            For Each ctrl In Controls
                If ctrl.Token = updatedControl.Token Then
                    newControls.Add(updatedControl)
                Else
                    newControls.Add(ctrl)
                End If
            Next

            Return New Tab(Me.TabToken, Me.TabName, Me.Height, Me.Width, Me.Containers, newControls, Me.Buttons, Me.IsMain)
        End Function

        ''' <summary>
        ''' Copies each collection into a new list or dictionary, so later changes to the caller's
        ''' collections do not show up here; the items themselves are shared. Passing Nothing for
        ''' any collection makes the List or Dictionary constructor throw ArgumentNullException.
        ''' </summary>
        Public Sub New(token As String, name As String, height As Integer, width As Integer, containers As Dictionary(Of String, Container), controls As IEnumerable(Of Control), buttons As Dictionary(Of String, ControlButton), isMain As Boolean)
            Me._TabToken = token
            Me._TabName = name
            Me._Height = height
            Me._Width = width
            Me._Containers = New Dictionary(Of String, Container)(containers)
            Me._Controls = New List(Of Control)(controls)
            Me._Buttons = New Dictionary(Of String, ControlButton)(buttons)
            Me._IsMain = isMain
        End Sub
        ''' <summary>
        ''' Reads one tab from JSON. 'contenedores', 'controles' and 'botones' are read with
        ''' GetProperty, so a missing key throws KeyNotFoundException, and a value that is not an
        ''' array throws on GetArrayLength.
        ''' </summary>
        Public Sub New(JObject As JsonElement, form As FormDetail)

            Me.ParentForm = form
            ' The properties still hold their defaults here, so each If assigns only when the JSON
            ' value differs from that default. VB compares Nothing equal to an empty string, so an
            ' empty 'tokenpestana' or 'pestana' leaves TabToken or TabName as Nothing rather than
            ' an empty string.
            If Me.TabToken <> JObject.ReadSTR("tokenpestana", "") Then Me._TabToken = JObject.ReadSTR("tokenpestana", "")
            If Me.TabName <> JObject.ReadSTR("pestana", "") Then Me._TabName = JObject.ReadSTR("pestana", "")
            If Me.Height <> JObject.ReadINT("alto", 0) Then Me._Height = JObject.ReadINT("alto", 0)
            If Me.Width <> JObject.ReadINT("ancho", 0) Then Me._Width = JObject.ReadINT("ancho", 0)
            If Me.IsMain <> JObject.ReadBool("principal") Then Me._IsMain = JObject.ReadBool("principal")

            'Containers
            Dim Containersx = JObject.GetProperty("contenedores")
            Dim DicContainersx As New Dictionary(Of String, Container)
            If Containersx.GetArrayLength > 0 Then
                For Each container In Containersx.EnumerateArray
                    Dim ContainerToken As String = container.ReadSTR("token", "")
                    ' Dictionary.Add throws ArgumentException when two containers carry the same
                    ' token, so one duplicate aborts the whole tab.
                    DicContainersx.Add(ContainerToken, New Container(container, Me.ParentForm))
                Next
            End If

            'controles
            Dim controlesx = JObject.GetProperty("controles")
            Dim DicControles As New List(Of Control)
            If controlesx.GetArrayLength > 0 Then
                For Each ctrl In controlesx.EnumerateArray
                    ' Controls keep JSON order, which decides the first match in GetControl and
                    ' FindValueByToken and the sequence HashContent hashes.
                    DicControles.Add(New Control(ctrl, Me.ParentForm))
                Next
            End If

            'botones
            Dim botonesx = JObject.GetProperty("botones")
            Dim DicButtons As New Dictionary(Of String, ControlButton)
            If botonesx.GetArrayLength > 0 Then
                For Each button In botonesx.EnumerateArray
                    Dim buttonToken As String = button.ReadSTR("token", "")
                    ' As with containers, a repeated button token throws ArgumentException from
                    ' Add.
                    DicButtons.Add(buttonToken, New ControlButton(button, Me.ParentForm))
                Next
            End If

            'DEFINIR LOCATION DEL GUARDAR

            Dim SolidsControls = DicControles.Where(Function(e) e.IsVisible AndAlso e.AutoSizeMaxSpace)
            Dim lowestControl = SolidsControls.OrderByDescending(Function(x) x.Y).Take(1).FirstOrDefault
            If lowestControl.IsNotNull Then
                Dim IsLibre As Boolean = True

                ' Every other control, visible or not, blocks the resize if it overlaps the
                ' candidate or reaches down to its top edge. Example: with the candidate at Y=300,
                ' a control at Y=100 with Height 150 has Bottom 250, less than 300, so it does not
                ' block; with Height 200 its Bottom is 300 and it does.
                For Each ctrl In DicControles
                    ' Is compares references, so only the candidate object itself is skipped, not
                    ' another control with equal fields.
                    If ctrl Is lowestControl Then Continue For
                    Dim rec = ctrl.Rec
                    If rec.IntersectsWith(lowestControl.Rec) Then
                        IsLibre = False
                        Exit For
                    Else
                        If rec.Bottom >= lowestControl.Y Then
                            IsLibre = False
                            Exit For
                        End If
                    End If
                Next

                ' Containers block only by overlapping the candidate; a container lying wholly
                ' above it does not.
                For Each item In DicContainersx.Values
                    If item.Rec.IntersectsWith(lowestControl.Rec) Then
                        IsLibre = False
                        Exit For
                    End If
                Next

                ' When nothing overlaps or reaches it, the candidate is replaced at its own index
                ' (IndexOf finds the same instance) by a copy keeping X and Y, at least 800 wide
                ' and 600 high. Example: Width 500 becomes 800, while Width 950 stays 950.
                If IsLibre Then
                    Dim index = DicControles.IndexOf(lowestControl)
                    DicControles(index) = lowestControl.WithLocation(lowestControl.X, lowestControl.Y, Math.Max(800, lowestControl.Width), 600)
                End If

            End If

            ' Assigned last, after the layout step may have swapped the candidate inside
            ' DicControles.
            Me._Containers = DicContainersx
            Me._Controls = DicControles
            Me._Buttons = DicButtons
        End Sub

    End Class

    ''' <summary>
    ''' A layout box on a tab, read from JSON, with its own list of buttons; Rec and MaxWidth are
    ''' computed from the stored fields on each read.
    ''' </summary>
    Public Class Container


        Public ReadOnly Property Id As String
        Public ReadOnly Property FieldId As String
        Public ReadOnly Property Token As String
        Public ReadOnly Property Label As String
        Public ReadOnly Property Type As Integer
        Public ReadOnly Property X As Integer
        Public ReadOnly Property Y As Integer
        Public ReadOnly Property Height As Integer
        Public ReadOnly Property Width As Integer
        Public ReadOnly Property Tab As String
        Public ReadOnly Property Icon As String
        Public ReadOnly Property Information As String
        Public ReadOnly Property TokenList As String
        Public ReadOnly Property IsPrimaryList As Boolean
        Public ParentForm As FormDetail
        Public ReadOnly Property Botones As New List(Of ContainerButton)
        ''' <summary>
        ''' CUANDO SE DEBE LIMPIAR MANUALMENTE DESDE LA RAIZ DEL FORMULARIO
        ''' </summary>
        Public Sub Dispose()
            On Error Resume Next

            ' Only drops the form link and empties Botones; ContainerButton holds no form link, so
            ' nothing else needs releasing.
            Me.ParentForm = Nothing
            Me.Botones?.Clear()
        End Sub


        ''' <summary>
        ''' Built fresh on each call from X, Y, Width and Height; Tab's constructor compares these
        ''' rectangles with the bottom control's when deciding whether to stretch it.
        ''' </summary>
        Public ReadOnly Property Rec As Rectangle
            Get
                Return New Rectangle(Me.X, Me.Y, Me.Width, Me.Height)
            End Get
        End Property
        ''' <summary>
        ''' True for the primary list container or for any container bound to a list through a
        ''' non-empty TokenList.
        ''' </summary>
        Public ReadOnly Property MaxWidth As Boolean
            Get
                Return Me.IsPrimaryList OrElse Not String.IsNullOrEmpty(Me.TokenList)
            End Get
        End Property

        ''' <summary>
        ''' Scalar fields fall back to defaults when keys are missing; 'botones' is optional,
        ''' guarded by IsNotNull and a positive length, so a container without buttons keeps an
        ''' empty Botones list.
        ''' </summary>
        Public Sub New(JObject As JsonElement, form As FormDetail)
            Me.ParentForm = form
            Me._Type = JObject.ReadINT("tipo", 0)
            Me._TokenList = JObject.ReadSTR("tokenlista", "")
            Me._IsPrimaryList = JObject.ReadBool("listado")
            Me._Id = JObject.ReadSTR("id", "")
            Me._FieldId = JObject.ReadSTR("idcampo", "")
            Me._Token = JObject.ReadSTR("token", "")

            Me._Label = JObject.ReadSTR("etiqueta", "")
            Me._Icon = JObject.ReadSTR("icono", "")
            Me._X = JObject.ReadINT("x", 0)
            Me._Y = JObject.ReadINT("y", 0)
            Me._Height = JObject.ReadINT("alto", 0)
            Me._Width = JObject.ReadINT("ancho", 0)
            Me._Tab = JObject.ReadSTR("pestana", "")
            Me._Information = JObject.ReadSTR("informacion", "")

            'botones
            Dim Botones = JObject.ReadProperty("botones")
            If Botones.IsNotNull AndAlso Botones.GetArrayLength > 0 Then
                For Each item In Botones.EnumerateArray
                    Me.Botones.Add(New ContainerButton(item))
                Next
            End If

        End Sub

        Public Overrides Function ToString() As String
            Return $"Container [Label: {Me.Label}]"
        End Function


    End Class

    ''' <summary>
    ''' One row of the value export built by FormDetail.CopyToDic and ToDic: the current value and
    ''' text against the ones loaded from the server, tagged with the form's RowID.
    ''' </summary>
    Public Class valueC
        Public Token As String
        Public Label As String
        Public NewValue As String
        Public LastValue As String
        Public NewText As String
        Public LastText As String

        Public RowId As String


        Public ReadOnly Property Changed As Boolean
            Get
                ' Uses VB string comparison, so Nothing and an empty string count as unchanged; a
                ' change in text alone, with the same value, is not reported.
                Return NewValue <> LastValue
            End Get
        End Property

    End Class

    ''' <summary>
    ''' One form, either the main record form or a list form (IsList). It is built from JSON with
    ''' every collection filled, or by the positional constructor that WithTab and WithTabs use.
    ''' </summary>
    Public Class FormDetail


        Public Event OnUpdated(oldform As FormDetail, newform As FormDetail)

        ''' <summary>
        ''' Events can only be raised inside the class that declares them, so outside code calls
        ''' this to pass an old and a new form to OnUpdated listeners.
        ''' </summary>
        Public Sub runOnUpdated(oldform As FormDetail, newform As FormDetail)
            RaiseEvent OnUpdated(oldform, newform)
        End Sub

        Public Property RowID As String
        Public Property Token As String
        Public Property Comments As List(Of BelvevanAnnotationDTO)
        Public Property AttachedFiles As List(Of BelvevanAnnotationDTO)
        Public Property Gallery As List(Of BelvevanAnnotationDTO)
        Public Property Tabs As List(Of Tab)
        Public Property Height As Integer
        Public Property Width As Integer
        Public Property Section As BelvevanSectionDTO
        Public Property SectionList As BelvevanSectionDTO
        Public Property IsList As Boolean
        Public Property List As ListItem
        Public Property TimeZone As String
        ''' <summary>
        ''' ['plantillasimpresion']
        ''' </summary>
        Public Property PrintDynamicDocumentoList As List(Of BelvevanDynamicDocumentDTO)
        ''' <summary>
        ''' Throws a NullReferenceException once Dispose has set PrintDynamicDocumentoList to
        ''' Nothing.
        ''' </summary>
        Public ReadOnly Property Count_PrintDynamicDocumentoList As Integer
            Get
                Return PrintDynamicDocumentoList.Count
            End Get
        End Property
        ''' <summary>
        ''' Comments, AttachedFiles and Gallery are lists after either constructor; Dispose clears
        ''' them but keeps them non-null, so these counts read 0 afterwards.
        ''' </summary>
        Public ReadOnly Property Count_Comments As Integer
            Get
                Return Comments.Count
            End Get
        End Property
        Public ReadOnly Property Count_AttachedFiles As Integer
            Get
                Return AttachedFiles.Count
            End Get
        End Property
        Public ReadOnly Property Count_Gallery As Integer
            Get
                Return Gallery.Count
            End Get
        End Property
        ''' <summary>
        ''' True when RowID is Nothing or empty, which is what the JSON constructor leaves when 'id'
        ''' is missing.
        ''' </summary>
        Public ReadOnly Property IsNew As Boolean
            Get
                Return String.IsNullOrEmpty(RowID)
            End Get
        End Property
        ''' <summary>
        ''' For a new record only, returns IsLocked of the first control in the first tab named '*'
        ''' that has any controls. A record with a RowID, no such tab, or only empty '*' tabs gives
        ''' False.
        ''' </summary>
        Public ReadOnly Property MainTextGenerateOnSave As Boolean
            Get
                If IsNew Then
                    For Each item In Tabs
                        If item.TabName = "*" Then
                            For Each item2 In item.Controls
                                Return item2.IsLocked
                            Next
                        End If
                    Next
                End If
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Disposes tabs and annotations, then drops the list, sections, back reference and dialog
        ''' lists. Tab and annotation objects are shared with any FormDetail made from this one by
        ''' WithTab or WithTabs, so disposing one affects the other.
        ''' </summary>
        Public Sub Dispose()
            On Error Resume Next

            If Tabs.IsNotEmpty Then
                For Each item In Tabs
                    item.Dispose()
                Next
                Tabs.Clear()
            End If
            If Comments IsNot Nothing Then
                For Each item In Comments
                    item.Dispose()
                Next
                Comments.Clear()
            End If
            If AttachedFiles IsNot Nothing Then
                For Each item In AttachedFiles
                    item.Dispose()
                Next
                AttachedFiles.Clear()
            End If
            If Gallery IsNot Nothing Then
                For Each item In Gallery
                    item.Dispose()
                Next
                Gallery.Clear()
            End If
            PrintDynamicDocumentoList?.Clear()
            PrintDynamicDocumentoList = Nothing
            List?.Dispose()
            List = Nothing
            Section = Nothing
            SectionList = Nothing
            ParentVirtualForm = Nothing

            Me.DialogList_Msgbox?.Clear()
            Me.DialogList_FromAdd?.Clear()
            Me.DialogList_ReportOpen?.Clear()
            Me.DialogList_FromOpen?.Clear()
            Me.DialogList_Msgbox = Nothing
            Me.DialogList_FromAdd = Nothing
            Me.DialogList_ReportOpen = Nothing
            Me.DialogList_FromOpen = Nothing

        End Sub

        'commands

#Region "Dialogs"
        ''' <summary>
        ''' Filled only by the JSON constructor; forms made by WithTab, WithTabs or the positional
        ''' constructor leave all four Nothing, so readers need a null check.
        ''' </summary>
        Public DialogList_Msgbox As List(Of FormDialog_MsgboxC)
        Public DialogList_FromAdd As List(Of FromDialog_FromAddC)
        Public DialogList_ReportOpen As List(Of FromDialog_ReportOpenC)
        Public DialogList_FromOpen As List(Of FromDialog_FromOpenC)
#End Region

        ''' <summary>
        ''' Finds the first control whose Id equals nativeName, scanning tabs and then controls in
        ''' order, and returns it together with its tab so the caller can rebuild both with
        ''' WithUpdatedControl and WithTab. Returns Nothing when no Id matches.
        ''' </summary>
        Public Function GetControl(nativeName As String) As Tuple(Of Tab, Control)
            For Each item In Me.Tabs
                For Each item2 In item.Controls
                    If item2.Id = nativeName Then
                        Return Tuple.Create(Of Tab, Control)(item, item2)
                    End If
                Next
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Appends one valueC per control to the caller's list, so several forms can feed one list
        ''' as GetAllValuesSync does. NewValue and NewText are the current Value and Title;
        ''' LastValue and LastText are the loaded ones, so valueC.Changed reports edits made since
        ''' load.
        ''' </summary>
        Public Sub CopyToDic(dicx As List(Of valueC))
            For Each item In Me.Tabs
                For Each ctrl In item.Controls
                    Dim v As New valueC
                    v.Token = ctrl.Token
                    v.Label = ctrl.Label
                    v.NewValue = ctrl.Value
                    v.NewText = ctrl.Title
                    v.LastValue = ctrl.server_Value
                    v.LastText = ctrl.server_Value_Text
                    v.RowId = Me.RowID
                    dicx.Add(v)
                Next
            Next
        End Sub

        ''' <summary>
        ''' Same rows as CopyToDic, but in a new list of its own.
        ''' </summary>
        Public Function ToDic() As List(Of valueC)
            Dim dicx As New List(Of valueC)
            For Each item In Me.Tabs
                For Each ctrl In item.Controls
                    Dim v As New valueC
                    v.Token = ctrl.Token
                    v.Label = ctrl.Label
                    v.NewValue = ctrl.Value
                    v.NewText = ctrl.Title
                    v.LastValue = ctrl.server_Value
                    v.LastText = ctrl.server_Value_Text
                    v.RowId = Me.RowID
                    dicx.Add(v)
                Next
            Next
            Return dicx
        End Function

        ''' <summary>
        ''' Maps Token to the loaded server_Value rather than the current Value, so edits made
        ''' through WithValue do not change the result. Add throws ArgumentException if two controls
        ''' in the form share a Token.
        ''' </summary>
        Public Function ToDiccTionary() As Dictionary(Of String, String)
            Dim dicx As New Dictionary(Of String, String)
            For Each item In Me.Tabs
                For Each ctrl In item.Controls
                    dicx.Add(ctrl.Token, ctrl.server_Value)
                Next
            Next
            Return dicx
        End Function

        ''' <summary>
        ''' Keyed by Id; controls whose Id is empty or Nothing are skipped, and TryAdd keeps the
        ''' first control when Ids repeat instead of throwing. Values are server_Value, as in
        ''' ToDiccTionary.
        ''' </summary>
        Public Function ToDiccTionaryByFieldName() As Dictionary(Of String, String)
            Dim dicx As New Dictionary(Of String, String)
            For Each item In Me.Tabs
                For Each ctrl In item.Controls
                    If ctrl.Id <> "" Then
                        dicx.TryAdd(ctrl.Id, ctrl.server_Value)
                    End If
                Next
            Next
            Return dicx
        End Function

        ''' <summary>
        ''' Back reference to the owning VirtualFormDTO; the JSON constructor passes it to ListItem
        ''' so list rows can find their forms.
        ''' </summary>
        Public ParentVirtualForm As VirtualFormDTO
        ''' <summary>
        ''' Builds a form from JSON. Optional parts are read with ReadProperty and used only when
        ''' IsNotNull, and for arrays only when non-empty. Results collect in locals and reach the
        ''' properties at the end, so while tabs are being built Me.Tabs is still unset even though
        ''' each tab already points at Me.
        ''' </summary>
        Public Sub New(JObject As JsonElement, _TimeZone As String, _parentVirtualForm As VirtualFormDTO)
            Me.ParentVirtualForm = _parentVirtualForm
            Me.TimeZone = _TimeZone
            Me.Token = JObject.ReadSTR("token", "")
            Me.Height = JObject.ReadINT("alto", 0)
            Me.Width = JObject.ReadINT("ancho", 0)
            Me.IsList = JObject.ReadBool("eslista")
            Me.RowID = JObject.ReadSTR("id", "")

            Dim Seccionxx = JObject.ReadProperty("seccion")
            Dim SeccionxxList = JObject.ReadProperty("seccionlista")


            Dim Comentariosxx = JObject.ReadProperty("comentarios")
            Dim Documentacionxx = JObject.ReadProperty("documentacion")
            Dim Galeriaxx = JObject.ReadProperty("galeria")
            Dim Listaxx = JObject.ReadProperty("lista")
            Dim Pestanasxx = JObject.ReadProperty("pestanas")
            Dim PlantillasImpresionxx = JObject.ReadProperty("plantillasimpresion")

            Dim MensajesxxMensajes = JObject.ReadProperty("mensajes")
            Dim MensajesxxComandos = JObject.ReadProperty("coladeagregado")
            Dim MensajesxxReportes = JObject.ReadProperty("abririnformes")
            Dim MensajesxxFormularios = JObject.ReadProperty("abrirregistros")


            Dim _Comments As New List(Of BelvevanAnnotationDTO)
            Dim _AttachedFiles As New List(Of BelvevanAnnotationDTO)
            Dim _Gallery As New List(Of BelvevanAnnotationDTO)
            Dim _tabs As New List(Of Tab)
            Dim _PrintList As New List(Of BelvevanDynamicDocumentDTO)


            ' These locals share names with the fields; unqualified names bind to the locals, and
            ' the Me. assignments at the end copy them to the fields.
            Dim DialogList_Msgbox As New List(Of FormDialog_MsgboxC)
            Dim DialogList_FromAdd As New List(Of FromDialog_FromAddC)
            Dim DialogList_ReportOpen As New List(Of FromDialog_ReportOpenC)
            Dim DialogList_FromOpen As New List(Of FromDialog_FromOpenC)

            If MensajesxxMensajes.IsNotNull AndAlso MensajesxxMensajes.GetArrayLength > 0 Then
                For Each item In MensajesxxMensajes.EnumerateArray
                    DialogList_Msgbox.Add(New FormDialog_MsgboxC(item))
                Next
            End If
            If MensajesxxComandos.IsNotNull AndAlso MensajesxxComandos.GetArrayLength > 0 Then
                For Each item In MensajesxxComandos.EnumerateArray
                    DialogList_FromAdd.Add(New FromDialog_FromAddC(item))
                Next
            End If
            If MensajesxxReportes.IsNotNull AndAlso MensajesxxReportes.GetArrayLength > 0 Then
                For Each item In MensajesxxReportes.EnumerateArray
                    DialogList_ReportOpen.Add(New FromDialog_ReportOpenC(item))
                Next
            End If
            If MensajesxxFormularios.IsNotNull AndAlso MensajesxxFormularios.GetArrayLength > 0 Then
                For Each item In MensajesxxFormularios.EnumerateArray
                    DialogList_FromOpen.Add(New FromDialog_FromOpenC(item))
                Next
            End If

            If PlantillasImpresionxx.IsNotNull AndAlso PlantillasImpresionxx.GetArrayLength > 0 Then
                For Each item In PlantillasImpresionxx.EnumerateArray
                    _PrintList.Add(New BelvevanDynamicDocumentDTO(item))
                Next
            End If

            If Seccionxx.IsNotNull Then Me.Section = New BelvevanSectionDTO(Seccionxx)
            If SeccionxxList.IsNotNull Then Me.SectionList = New BelvevanSectionDTO(SeccionxxList)
            If Comentariosxx.IsNotNull AndAlso Comentariosxx.GetArrayLength > 0 Then
                For Each item In Comentariosxx.EnumerateArray
                    _Comments.Add(New BelvevanAnnotationDTO(item))
                Next
            End If
            If Documentacionxx.IsNotNull AndAlso Documentacionxx.GetArrayLength > 0 Then
                For Each item In Documentacionxx.EnumerateArray
                    _AttachedFiles.Add(New BelvevanAnnotationDTO(item))
                Next
            End If
            If Galeriaxx.IsNotNull AndAlso Galeriaxx.GetArrayLength > 0 Then
                For Each item In Galeriaxx.EnumerateArray
                    _Gallery.Add(New BelvevanAnnotationDTO(item))
                Next
            End If
            ' ListItem looks up each row's form in ParentVirtualForm.ListForms, which is why
            ' VirtualFormDTO builds all list forms before the main form.
            If Listaxx.IsNotNull Then Me.List = New ListItem(Listaxx, Me.ParentVirtualForm)
            If Pestanasxx.IsNotNull AndAlso Pestanasxx.GetArrayLength > 0 Then
                For Each item In Pestanasxx.EnumerateArray
                    ' Each tab gets Me as ParentForm and hands it on to its controls, containers
                    ' and buttons.
                    _tabs.Add(New Tab(item, Me))
                Next
            End If

            Me.Comments = _Comments
            Me.AttachedFiles = _AttachedFiles
            Me.Gallery = _Gallery
            Me.Tabs = _tabs
            Me.PrintDynamicDocumentoList = _PrintList

            Me.DialogList_Msgbox = DialogList_Msgbox
            Me.DialogList_FromAdd = DialogList_FromAdd
            Me.DialogList_ReportOpen = DialogList_ReportOpen
            Me.DialogList_FromOpen = DialogList_FromOpen
        End Sub

        ''' <summary>
        ''' Returns a new FormDetail whose copied tab list has the tab with the same TabToken
        ''' replaced; with no match the copy holds the old tabs. Section, List, ParentVirtualForm,
        ''' PrintDynamicDocumentoList and the annotation items are the same instances, while the
        ''' dialog lists are left Nothing. The change chain is control.WithValue,
        ''' tab.WithUpdatedControl, form.WithTab, then virtualForm.WithUpdatedForm.
        ''' </summary>
        Public Function WithTab(updatedTab As Tab) As FormDetail
            Dim newTabs As New List(Of Tab)(Me.Tabs)
            ' FindIndex gives the first matching index, or -1 when no tab has that token.
            Dim index As Integer = newTabs.FindIndex(Function(t) t.TabToken = updatedTab.TabToken)

            If index <> -1 Then newTabs(index) = updatedTab

            Return New FormDetail(
Me.Token, Me.Comments, Me.AttachedFiles, Me.Gallery,
newTabs, Me.Height, Me.Width, Me.Section, Me.SectionList,
Me.IsList, Me.List, Me.TimeZone, Me.ParentVirtualForm, Me.RowID, Me.PrintDynamicDocumentoList)
        End Function

        ''' <summary>
        ''' Like WithTab but swaps the whole tab list; the constructor copies newTabs into a new
        ''' list, so the caller's sequence is not kept.
        ''' </summary>
        Public Function WithTabs(newTabs As IEnumerable(Of Tab)) As FormDetail
            Return New FormDetail(
Me.Token, Me.Comments, Me.AttachedFiles, Me.Gallery,
newTabs, Me.Height, Me.Width, Me.Section, Me.SectionList, Me.IsList, Me.List, Me.TimeZone,
Me.ParentVirtualForm, Me.RowID, Me.PrintDynamicDocumentoList)
        End Function

        Public Overrides Function ToString() As String
            Return $"FormDetail [Number of Tabs: {Me.Tabs.Count}]"
        End Function


        ''' <summary>
        ''' Positional constructor: copies the four sequences into new lists, keeps the other
        ''' references as given, and leaves the dialog lists unset. Passing Nothing for any of the
        ''' four sequences makes the List constructor throw ArgumentNullException.
        ''' </summary>
        Public Sub New(token As String, comments As IEnumerable(Of BelvevanAnnotationDTO), documentation As IEnumerable(Of BelvevanAnnotationDTO),
                   gallery As IEnumerable(Of BelvevanAnnotationDTO), tabs As IEnumerable(Of Tab), height As Integer, width As Integer,
                   section As BelvevanSectionDTO, sectionList As BelvevanSectionDTO, isList As Boolean, listx As ListItem, _TimeZone As String,
                   _parentVirtualForm As VirtualFormDTO, _RowID As String, _PrintDynamicDocumentoList As List(Of BelvevanDynamicDocumentDTO))

            Me.TimeZone = _TimeZone
            Me.Token = token
            Me.Comments = New List(Of BelvevanAnnotationDTO)(comments)
            Me.AttachedFiles = New List(Of BelvevanAnnotationDTO)(documentation)
            Me.Gallery = New List(Of BelvevanAnnotationDTO)(gallery)
            Me.Tabs = New List(Of Tab)(tabs)
            Me.Height = height
            Me.Width = width
            Me.Section = section
            Me.SectionList = sectionList
            Me.IsList = isList
            Me.List = listx
            Me.ParentVirtualForm = _parentVirtualForm
            Me.RowID = _RowID
            Me.PrintDynamicDocumentoList = _PrintDynamicDocumentoList
        End Sub

    End Class

    ''' <summary>
    ''' The grid of a list form: column definitions by name, rows of string values keyed by column,
    ''' and the longest text length of each STR column.
    ''' </summary>
    Public Class ListItem


        Public ParentForm As VirtualFormDTO
        Public ReadOnly Property Columns As Dictionary(Of String, BelvevanFieldDTO)
        Public ReadOnly Property Rows As New List(Of ListItemRow)
        Public ReadOnly Property MaxLengthSTRColumn As Dictionary(Of String, Integer)

        ''' <summary>
        ''' One grid row; Values pairs the column names by position with the 'datos' array, and
        ''' ListForm is the list form registered under the row's token.
        ''' </summary>
        Public Class ListItemRow

            Public ReadOnly ListForm As FormDetail
            Public ReadOnly Property Token As String
            Public ReadOnly Property Values As New Dictionary(Of String, String)
            Public Sub New(JObject As JsonElement, xColumns As Dictionary(Of String, BelvevanFieldDTO), _listForm As FormDetail)
                Me.ListForm = _listForm

                Dim Datosxx As List(Of String) = JObject.ReadListDirectSTR("datos")
                Me._Token = JObject.ReadSTR("token", "")
                Dim Columnas As List(Of String) = xColumns.Keys.ToList
                ' Column i receives datos(i), relying on Keys following the order in which the
                ' columns were added. A 'datos' array shorter than the column list throws
                ' ArgumentOutOfRangeException, and extra entries are ignored.
                For i As Integer = 0 To Columnas.Count - 1
                    Me.Values.Add(Columnas(i), Datosxx(i))
                Next

            End Sub
        End Class


        ''' <summary>
        ''' Clears the three collections and drops the VirtualFormDTO link; the rows' ListForm
        ''' references are not disposed here, since those forms are owned by
        ''' VirtualFormDTO.ListForms.
        ''' </summary>
        Public Sub Dispose()
            On Error Resume Next

            Me.ParentForm = Nothing

            Me.Columns?.Clear()
            Me.Rows?.Clear()
            Me.MaxLengthSTRColumn?.Clear()

        End Sub

        ''' <summary>
        ''' Reads 'columnas', then 'columnasdetalles' and 'filas' through GetProperty, so those two
        ''' keys must be present. Columns must exist before rows, and rows before the length pass at
        ''' the end.
        ''' </summary>
        Public Sub New(JObject As JsonElement, _parentForm As VirtualFormDTO)
            Me.ParentForm = _parentForm
            ' Rows already has an initializer, so only Columns and MaxLengthSTRColumn are actually
            ' created by these checks.
            If Me.Columns Is Nothing Then Me._Columns = New Dictionary(Of String, BelvevanFieldDTO)
            If Me.Rows Is Nothing Then Me._Rows = New List(Of ListItemRow)
            If Me.MaxLengthSTRColumn Is Nothing Then Me._MaxLengthSTRColumn = New Dictionary(Of String, Integer)

            Dim Columnas = JObject.ReadListDirectSTR("columnas")
            For Each columna In Columnas
                ' Each name starts with a Nothing definition; a repeated name throws
                ' ArgumentException from Add.
                Me.Columns.Add(columna, Nothing)
            Next
            Dim xColumnasdetalles = JObject.GetProperty("columnasdetalles")
            For Each item In xColumnasdetalles.EnumerateArray
                Dim key As String = item.ReadSTR("key", "")
                Dim Valuex = item.ReadProperty("value")
                ' Details for names not listed in 'columnas' are dropped, and a column without
                ' details keeps Nothing, which the length pass below skips.
                If Me.Columns.ContainsKey(key) Then
                    Me.Columns(key) = New BelvevanFieldDTO(Valuex)
                End If
            Next

            Dim xfilasx = JObject.GetProperty("filas")
            For Each item In xfilasx.EnumerateArray
                ' The row token is looked up with GetM in the parent's ListForms, so those forms
                ' must already be registered when this list is built.
                Me.Rows.Add(New ListItemRow(item, Columns, _parentForm.ListForms.GetM(item.ReadSTR("token", ""))))
            Next

            ' For each column whose definition has format STR, stores the longest value length
            ' over all rows. Example: values 'ab', 'abcde' and '' give 5; with no rows the entry
            ' is 0.
            For Each item In Me.Columns
                If item.Value IsNot Nothing AndAlso item.Value.Format = FieldFormatE.STR Then
                    Dim MaxLenSTR = 0
                    For Each item2 In Me.Rows
                        Dim xValor = item2.Values(item.Key)
                        MaxLenSTR = Math.Max(MaxLenSTR, xValor.Length)
                    Next
                    Me.MaxLengthSTRColumn.Add(item.Key, MaxLenSTR)
                End If
            Next

        End Sub


    End Class

    ''' <summary>
    ''' One input field on a tab, read-only except for Value. Besides the current Value and Title it
    ''' keeps server_Value and server_Value_Text as loaded, which the export and comparison methods
    ''' rely on; the With methods return changed copies through the full constructor.
    ''' </summary>
    Public Class Control : Implements IDataBasicInformation

        ''' <summary>
        ''' Estimated cell width: 70, plus 15 for a Guid field, plus 10 per character beyond seven,
        ''' measuring Title for Guid fields and Value otherwise. Example: a 10-character Value gives
        ''' 70 + 30 = 100; a Guid field whose Title has 8 characters gives 70 + 15 + 10 = 95.
        ''' </summary>
        Public ReadOnly Property CellWidth As Integer
            Get
                Dim isGuidFormat As Boolean = Me.FormatEnum = FieldFormatE.Guid
                Dim textLength As Integer = If(Me.FormatEnum = FieldFormatE.Guid, Me.Title.STR.Length, Me.Value.STR.Length)
                Return 70 + If(isGuidFormat, 15, 0) + If(textLength > 7, (textLength - 7) * 10, 0)
            End Get
        End Property

        ''' <summary>
        ''' Fixed minimum width per format: 160 for date and time, 180 for Guid, 140 for text, 60
        ''' for numbers, and 100 for booleans, dates, times and any other format.
        ''' </summary>
        Public ReadOnly Property MinWidthAprx As Integer
            Get
                Select Case Me.FormatEnum
                    Case FieldFormatE.BOOL
                        Return 100
                    Case FieldFormatE.DATE
                        Return 100
                    Case FieldFormatE.DateAndTime
                        Return 160
                    Case FieldFormatE.TIME
                        Return 100
                    Case FieldFormatE.DEC
                        Return 60
                    Case FieldFormatE.INT
                        Return 60
                    Case FieldFormatE.Guid
                        Return 180
                    Case FieldFormatE.STR
                        Return 140
                    Case Else
                        Return 100
                End Select
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return $"Control [Label: {Me.Label}, Value: {Me.Value}, Text: {Me.Title}]"
        End Function

        Public ReadOnly Property Id As String
        Public ReadOnly Property FieldId As String
        Public ReadOnly Property Token As String
        Public ReadOnly Property Label As String
        Public ReadOnly Property IsLabelLeft As Boolean
        Public ReadOnly Property LabelWidth As Integer
        Public ReadOnly Property IsUtc As Boolean
        Public ReadOnly Property IsMultiline As Boolean
        Public ReadOnly Property IsModified As Boolean
        Public ReadOnly Property Icon As String
        Public ReadOnly Property X As Integer
        Public ReadOnly Property Y As Integer
        Public ReadOnly Property Height As Integer
        Public ReadOnly Property Width As Integer
        Public ReadOnly Property Tab As String
        Public ReadOnly Property FormatName As String
        Public ReadOnly Property FormatEnum As FieldFormatE
        Public ReadOnly Property Information As String
        Public ReadOnly Property IsRequired As Boolean
        Public ReadOnly Property IsLocked As Boolean
        Public ReadOnly Property IsVisible As Boolean
        Public ReadOnly Property FieldRole As RoleFieldE
        Public ReadOnly Property IsFile As Boolean
        Public ReadOnly Property Type As Integer
        Public ReadOnly Property InputType As String
        Public ReadOnly Property InputStep As String

        ''' <summary>
        ''' The only writable data property; it backs IDataBasicInformation.ID. The date setters and
        ''' Value_Dec write through it and change this instance in place, unlike WithValue, which
        ''' returns a copy.
        ''' </summary>
        Public Property Value As String Implements IDataBasicInformation.ID
        Public ReadOnly Property Title As String Implements IDataBasicInformation.Title
        Public ReadOnly Property PreviewIMG As String Implements IDataBasicInformation.PreviewIMG
        Public ReadOnly Property PreviewIMGRound As Boolean Implements IDataBasicInformation.PreviewIMGRound
        Public ReadOnly Property Rec As Rectangle
            Get
                Return New Rectangle(Me.X, Me.Y, Me.Width, Me.Height)
            End Get
        End Property
        ''' <summary>
        ''' Marks the controls Tab's constructor may stretch to fill the space below them: multiline
        ''' fields and HTML editors.
        ''' </summary>
        Public ReadOnly Property AutoSizeMaxSpace As Boolean
            Get
                Return Me.IsMultiline OrElse Me.FieldRole = RoleFieldE.HTML_Editor
            End Get
        End Property
        Public ReadOnly Property Placeholder As String
            Get
                If Me.IsAutogeneratedOnSave Then Return "* Automático *"
                Return ""
            End Get
        End Property
        ''' <summary>
        ''' Reads Value as a decimal through DEC with 0 as the fallback, and writes a decimal back
        ''' as text through ToSQL.
        ''' </summary>
        Public Property Value_Dec As Decimal
            Get
                Return Me.Value.DEC(0D)
            End Get
            Set(value As Decimal)
                Me.Value = value.ToSQL
            End Set
        End Property
        ''' <summary>
        ''' True only for the exact string '1'; 'true' or '01' read as False.
        ''' </summary>
        Public ReadOnly Property Value_Bool As Boolean
            Get
                Return Me.Value = "1"
            End Get
        End Property
        Public ReadOnly Property IncorrectValueStatus As String
        Public ReadOnly Property LockStatus As String

        ''' <summary>
        ''' Nothing and an empty string both count as unfilled; a value of only spaces counts as
        ''' filled.
        ''' </summary>
        Public ReadOnly Property IsFilled As Boolean
            Get
                Return Not String.IsNullOrEmpty(Me.Value)
            End Get
        End Property

        ''' <summary>
        ''' Filled only by the JSON constructor; copies from the With methods start with an empty
        ''' list because the full constructor has no parameter for it.
        ''' </summary>
        Public ReadOnly Property DropDowList As New List(Of DropDownItem)

        Public ParentForm As FormDetail
        Public ReadOnly Property TokenList As String
        ''' <summary>
        ''' The 'valor' read at load. Nothing in this class changes it, so it stays the baseline for
        ''' valueC.LastValue and ToDiccTionary.
        ''' </summary>
        Public ReadOnly Property server_Value As String
        Public ReadOnly Property server_Value_Text As String
        Public ReadOnly Property RelationWithSectionId As String
        Public ReadOnly Property IsFlatIcon As Boolean
        Public ReadOnly Property IsGiant As Boolean
        Public ReadOnly Property MaxValue As Decimal?
        Public ReadOnly Property MinValue As Decimal?
        Public ReadOnly Property IsAutogeneratedOnSave As Boolean


        Public ReadOnly Property IconFieldURL As String
        Public ReadOnly Property BadgetsStyle As Dictionary(Of String, Integer)

        Public ReadOnly Property ShowTime As Boolean
            Get
                Return Me.FormatEnum = FieldFormatE.DateAndTime Or Me.FormatEnum = FieldFormatE.TIME
            End Get
        End Property

        Public ReadOnly Property ShowSeconds As Boolean
            Get
                Return Me.FieldRole = RoleFieldE.ConSegundos
            End Get
        End Property

        ''' <summary>
        ''' Display format for date and time fields; seconds appear only when FieldRole is
        ''' ConSegundos, and non-date formats get an empty string. Example: a DateAndTime field with
        ''' that role gives 'yyyy-MM-dd HH:mm:ss'.
        ''' </summary>
        Public ReadOnly Property DateForma As String
            Get
                If Me.FormatEnum = FieldFormatE.TIME Then
                    Return If(Me.ShowSeconds, "HH:mm:ss", "HH:mm")
                ElseIf Me.FormatEnum = FieldFormatE.DATE Then
                    Return "yyyy-MM-dd"
                ElseIf Me.FormatEnum = FieldFormatE.DateAndTime Then
                    Return If(Me.ShowSeconds, "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm")
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        ''' <summary>
        ''' Reads Value as a nullable date according to FormatEnum; an empty Value, or any format
        ''' other than TIME, DATE and DateAndTime, gives Nothing.
        ''' </summary>
        Public Property Value_DateTimeNullable As Date?
            Get
                Dim result As Date? = Nothing
                If Me.Value = "" Then
                    Return Nothing
                ElseIf Me.FormatEnum = FieldFormatE.TIME Then
                    If Me.Value <> "" Then
                        ' A short time of at most nine characters with a colon, such as '10:30',
                        ' is prefixed with today's date from Date.Now before being parsed as local
                        ' time; longer text is parsed as it stands.
                        If Me.Value.Length <= 9 AndAlso Me.Value.Contains(":") Then
                            Dim fullDate As String = Date.Now.ToSQL_Date(False) & " " & Me.Value
                            Return fullDate.ToDateTime_Local
                        Else
                            Return Me.Value.ToDateTime_Local
                        End If
                    Else
                        Return Nothing
                    End If
                Else
                    If Me.FormatEnum = FieldFormatE.DateAndTime Then
                        ' Date-and-time text is read as UTC and converted to local time for
                        ' ParentForm.TimeZone, so ParentForm must be set; plain dates are read as
                        ' local with no conversion.
                        result = Me.Value.ToDateDesdeMySQLNulable_UTC.ToLocalTime_PN(Me.ParentForm.TimeZone)
                    ElseIf Me.FormatEnum = FieldFormatE.DATE Then
                        result = Me.Value.ToDateDesdeMySQLNulable_Local
                    End If
                    If Not result.HasValue Then
                        Return Nothing
                    Else
                        Return result.Value
                    End If
                End If
            End Get
            Set(newValue As Date?)
                ' On write, Nothing clears the field and TIME is written with ToSQL_Time.
                ' Date.MinValue clears the field, and any other date is written with ToSQL;
                ' DateAndTime is first taken back to UTC from ParentForm.TimeZone, as in
                ' WithValue(Date?).
                If Not newValue.HasValue Then
                    Me.Value = ""
                    Return
                End If
                If Me.FormatEnum = FieldFormatE.TIME Then
                    Me.Value = newValue.ToSQL_Time(False)
                    Return
                End If
                If newValue.HasValue AndAlso newValue.Value <> Date.MinValue Then
                    If Me.FormatEnum = FieldFormatE.DateAndTime Then newValue = newValue.ToUTC_PN(Me.ParentForm.TimeZone)
                    Me.Value = newValue.ToSQL(False)
                    Return
                End If
                Me.Value = ""
            End Set
        End Property

        ''' <summary>
        ''' Non-nullable twin of Value_DateTimeNullable that uses Date.MinValue for an empty or
        ''' unreadable value. Unlike the nullable getter, TIME text goes through the local date
        ''' parser with no date prefix, and formats other than DATE, TIME and DateAndTime read as
        ''' Date.MinValue.
        ''' </summary>
        Public Property Value_DateTime As Date
            Get
                Dim result As Date? = Nothing
                If Me.Value = "" Then
                    Return Date.MinValue
                Else
                    If Me.FormatEnum = FieldFormatE.DateAndTime Then
                        result = Me.Value.ToDateDesdeMySQLNulable_UTC.ToLocalTime_PN(Me.ParentForm.TimeZone)
                    ElseIf Me.FormatEnum = FieldFormatE.DATE OrElse Me.FormatEnum = FieldFormatE.TIME Then
                        result = Me.Value.ToDateDesdeMySQLNulable_Local
                    End If
                    If Not result.HasValue Then
                        Return Date.MinValue
                    Else
                        Return result.Value
                    End If
                End If
            End Get
            Set(newValue As Date)
                ' Date.MinValue clears the field, matching what the getter returns for an empty
                ' Value, so an empty field stays empty on a read-write round trip.
                If newValue = Date.MinValue Then
                    Me.Value = ""
                    Return
                End If
                ' Time is written with seconds through ToSQL_HoraConSegundos, unlike the nullable
                ' setter's ToSQL_Time.
                If Me.FormatEnum = FieldFormatE.TIME Then
                    Me.Value = newValue.ToSQL_HoraConSegundos(False)
                    Return
                End If
                ' Other formats fall through without writing, so Value keeps its previous text.
                If Me.FormatEnum = FieldFormatE.DATE OrElse Me.FormatEnum = FieldFormatE.DateAndTime Then
                    If Me.FormatEnum = FieldFormatE.DateAndTime Then newValue = ToUTC_PN(newValue, Me.ParentForm.TimeZone).Value
                    Me.Value = newValue.ToSQL(False)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Returns a copy with the date written as text for the field's format, instead of changing
        ''' this instance as the Value_DateTime setters do. Date-and-time is converted to UTC with
        ''' ParentForm.TimeZone before ToSQL_DateTime; Nothing or a non-date format gives an empty
        ''' value.
        ''' </summary>
        Public Function WithValue(newValue As Date?) As Control
            If Not newValue.HasValue Then
                Return WithValue(String.Empty)
            ElseIf Me.FormatEnum = FieldFormatE.TIME Then
                Return WithValue(newValue.ToSQL_Time(False))
            ElseIf Me.FormatEnum = FieldFormatE.DATE Then
                Return WithValue(newValue.ToSQL_Date_Nullable(False))
            ElseIf Me.FormatEnum = FieldFormatE.DateAndTime Then
                Return WithValue(newValue.ToUTC_PN(Me.ParentForm.TimeZone).Value.ToSQL_DateTime(False))
            Else
                Return WithValue(String.Empty)
            End If
        End Function

        ''' <summary>
        ''' Copy with a new position and size and everything else kept. The constructor takes height
        ''' before width, hence _newH before _newW in the call; Tab's constructor uses this to
        ''' stretch the bottom control.
        ''' </summary>
        Public Function WithLocation(_newX As Integer, _newY As Integer, _newW As Integer, _newH As Integer) As Control
            Return New Control(Me.Id, Me.FieldId, Me.Token, Me.Label, Me.IsLabelLeft, Me.LabelWidth, Me.IsUtc, Me.IsMultiline, Me.IsModified, Me.Icon,
                               _newX, _newY, _newH, _newW, Me.Tab, Me.FormatName, Me.FormatEnum, Me.Information, Me.IsRequired, Me.IsLocked, Me.IsVisible,
                               Me.FieldRole, Me.IsFile, Me.Type, Me.InputType, Me.InputStep, Me.Value, Me.Title, Me.PreviewIMG, Me.PreviewIMGRound,
                               Me.IncorrectValueStatus, Me.LockStatus, Me.TokenList, Me.server_Value, Me.server_Value_Text, Me.RelationWithSectionId,
                               Me.IsFlatIcon, Me.IsGiant, Me.MaxValue, Me.MinValue, Me.IsAutogeneratedOnSave, Me.IconFieldURL, Me.ParentForm, Me.BadgetsStyle)
        End Function

        ''' <summary>
        ''' Copy with a new Value; server_Value stays as loaded, so valueC.Changed is true for the
        ''' copy whenever the texts differ.
        ''' </summary>
        Public Function WithValue(newValue As String) As Control
            Return New Control(Me.Id, Me.FieldId, Me.Token, Me.Label, Me.IsLabelLeft, Me.LabelWidth, Me.IsUtc, Me.IsMultiline, Me.IsModified, Me.Icon,
                               Me.X, Me.Y, Me.Height, Me.Width, Me.Tab, Me.FormatName, Me.FormatEnum, Me.Information, Me.IsRequired, Me.IsLocked, Me.IsVisible,
                               Me.FieldRole, Me.IsFile, Me.Type, Me.InputType, Me.InputStep, newValue, Me.Title, Me.PreviewIMG, Me.PreviewIMGRound,
                               Me.IncorrectValueStatus, Me.LockStatus, Me.TokenList, Me.server_Value, Me.server_Value_Text, Me.RelationWithSectionId,
                               Me.IsFlatIcon, Me.IsGiant, Me.MaxValue, Me.MinValue, Me.IsAutogeneratedOnSave, Me.IconFieldURL, Me.ParentForm, Me.BadgetsStyle)
        End Function

        ''' <summary>
        ''' Copy with a new Title, the display text; Value and the server fields are unchanged.
        ''' </summary>
        Public Function WithValueText(newValueText As String) As Control
            Return New Control(Me.Id, Me.FieldId, Me.Token, Me.Label, Me.IsLabelLeft, Me.LabelWidth, Me.IsUtc, Me.IsMultiline, Me.IsModified, Me.Icon,
                               Me.X, Me.Y, Me.Height, Me.Width, Me.Tab, Me.FormatName, Me.FormatEnum, Me.Information, Me.IsRequired, Me.IsLocked, Me.IsVisible,
                               Me.FieldRole, Me.IsFile, Me.Type, Me.InputType, Me.InputStep, Me.Value, newValueText, Me.PreviewIMG, Me.PreviewIMGRound,
                               Me.IncorrectValueStatus, Me.LockStatus, Me.TokenList, Me.server_Value, Me.server_Value_Text, Me.RelationWithSectionId,
                               Me.IsFlatIcon, Me.IsGiant, Me.MaxValue, Me.MinValue, Me.IsAutogeneratedOnSave, Me.IconFieldURL, Me.ParentForm, Me.BadgetsStyle)
        End Function

        ''' <summary>
        ''' Copy with a new PreviewIMG; PreviewIMGRound is recomputed by the constructor rather than
        ''' taken from this instance.
        ''' </summary>
        Public Function WithValueImageURL(newImageURL As String) As Control
            Return New Control(Me.Id, Me.FieldId, Me.Token, Me.Label, Me.IsLabelLeft, Me.LabelWidth, Me.IsUtc, Me.IsMultiline, Me.IsModified, Me.Icon,
                               Me.X, Me.Y, Me.Height, Me.Width, Me.Tab, Me.FormatName, Me.FormatEnum, Me.Information, Me.IsRequired, Me.IsLocked, Me.IsVisible,
                               Me.FieldRole, Me.IsFile, Me.Type, Me.InputType, Me.InputStep, Me.Value, Me.Title, newImageURL, Me.PreviewIMGRound,
                               Me.IncorrectValueStatus, Me.LockStatus, Me.TokenList, Me.server_Value, Me.server_Value_Text, Me.RelationWithSectionId,
                               Me.IsFlatIcon, Me.IsGiant, Me.MaxValue, Me.MinValue, Me.IsAutogeneratedOnSave, Me.IconFieldURL, Me.ParentForm, Me.BadgetsStyle)
        End Function

        ''' <summary>
        ''' Full constructor behind the With methods; it assigns the backing fields directly, sets
        ''' Value through its property, and leaves DropDowList empty.
        ''' </summary>
        Public Sub New(_id As String,
                       _fieldId As String,
                       _token As String,
                       _label As String,
                       _isLabelLeft As Boolean,
                       _labelWidth As Integer,
                       _isUtc As Boolean,
                       _isMultiline As Boolean,
                       _isModified As Boolean,
                       _icon As String,
                       _x As Integer,
                       _y As Integer,
                       _height As Integer,
                       _width As Integer,
                       _tab As String,
                       _formatName As String,
                       _formatEnum As FieldFormatE,
                       _information As String,
                       _isRequired As Boolean,
                       _isLocked As Boolean,
                       _isVisible As Boolean,
                       _fieldRole As RoleFieldE,
                       _isFile As Boolean,
                       _type As Integer,
                       _inputType As String,
                       _inputStep As String,
                       _value As String,
                       _value_Text As String,
                       _value_Img As String,
                       _value_ImgRound As Boolean,
                       _incorrectValueStatus As String,
                       _lockStatus As String,
                       _tokenList As String,
                       _server_Value As String,
                       _server_Value_Text As String,
                       _RelationWithSectionId As String,
                       _IsFlatIcon As Boolean,
                       _IsGiant As Boolean,
                       _MaxValue As Decimal?,
                       _MinValue As Decimal?,
                       _IsAutogeneratedOnSave As Boolean,
                       _IconFieldURL As String,
                       form As FormDetail,
                       _badgets As Dictionary(Of String, Integer)
                       )
            Me._BadgetsStyle = _badgets
            Me._IconFieldURL = _IconFieldURL
            Me._Id = _id
            Me._FieldId = _fieldId
            Me._Token = _token
            Me._Label = _label
            Me._IsLabelLeft = _isLabelLeft
            Me._LabelWidth = _labelWidth
            Me._IsUtc = _isUtc
            Me._IsMultiline = _isMultiline
            Me._IsModified = _isModified
            Me._Icon = _icon
            Me._X = _x
            Me._Y = _y
            Me._Height = _height
            Me._Width = _width
            Me._Tab = _tab
            Me._FormatName = _formatName
            Me._FormatEnum = _formatEnum
            Me._Information = _information
            Me._IsRequired = _isRequired
            Me._IsLocked = _isLocked
            Me._IsVisible = _isVisible
            Me._FieldRole = _fieldRole
            Me._IsFile = _isFile
            Me._Type = _type
            Me._InputType = _inputType
            Me._InputStep = _inputStep
            Me.Value = _value
            Me._Title = _value_Text
            Me._PreviewIMG = _value_Img
            Me._PreviewIMGRound = _value_ImgRound
            Me._IncorrectValueStatus = _incorrectValueStatus
            Me._LockStatus = _lockStatus
            Me._TokenList = _tokenList
            Me._server_Value = _server_Value
            Me._server_Value_Text = _server_Value_Text
            Me._RelationWithSectionId = _RelationWithSectionId.STR
            ' PreviewIMGRound is overwritten here from RelationWithSectionId, tested with LikeM
            ' against three fixed identifiers, so the _value_ImgRound argument assigned above does
            ' not survive.
            Me._PreviewIMGRound = Me.RelationWithSectionId.LikeM("eec5029a-440d-4505-8560-b88b3ff5917d", "dfd2c902-56e8-4200-90da-d429ff59dcee", "c6e071c7-776f-4300-aa55-c711fd1da916")

            Me.ParentForm = form

            Me._IsFlatIcon = _IsFlatIcon
            Me._IsGiant = _IsGiant
            Me._MaxValue = _MaxValue
            Me._MinValue = _MinValue
            Me._IsAutogeneratedOnSave = _IsAutogeneratedOnSave

        End Sub

        ''' <summary>
        ''' Reads one control from JSON with defaults for missing keys. 'valor' and 'valor_txt' are
        ''' read twice, into Value and Title and into the server fields, so both pairs start equal
        ''' and later edits are measured against the loaded pair.
        ''' </summary>
        Public Sub New(JObject As JsonElement, form As FormDetail)
            Me.ParentForm = form
            Me._TokenList = JObject.ReadSTR("tokenlista", "")
            Me._Id = JObject.ReadSTR("id", "")
            Me._FieldId = JObject.ReadSTR("idcampo", "")
            Me._Token = JObject.ReadSTR("token", "")
            Me._Label = JObject.ReadSTR("etiqueta", "")
            Me._IsLabelLeft = JObject.ReadBool("etizq")
            Me._LabelWidth = JObject.ReadINT("etancho", 0)
            Me._IsUtc = JObject.ReadBool("esutc")
            Me._IsMultiline = JObject.ReadBool("esmultilinea")
            Me._IsModified = JObject.ReadBool("modificado")
            Me._Icon = JObject.ReadSTR("icono", "")
            Me._X = JObject.ReadINT("x", 0)
            Me._Y = JObject.ReadINT("y", 0)
            Me._Height = JObject.ReadINT("alto", 0)
            Me._Width = JObject.ReadINT("ancho", 0)
            Me._Tab = JObject.ReadSTR("pestana", "")
            Me._FormatName = JObject.ReadSTR("formato", "")
            ' Numeric codes are cast to the enums without a range check, so an unknown code
            ' becomes an unnamed enum value and falls into Case Else in MinWidthAprx.
            Me._FormatEnum = CType(JObject.ReadINT("formatonum", 0), FieldFormatE)
            Me._Information = JObject.ReadSTR("informacion", "")
            Me._IsRequired = JObject.ReadBool("obligatorio")
            Me._IsLocked = JObject.ReadBool("bloqueado")
            Me._IsVisible = JObject.ReadBool("visible")
            Me._FieldRole = CType(JObject.ReadINT("rolcampo", 0), RoleFieldE)
            Me._IsFile = JObject.ReadBool("esarchivo")
            Me._Type = JObject.ReadINT("tipo", 0)
            Me._InputType = JObject.ReadSTR("inputtype", "")
            Me._InputStep = JObject.ReadSTR("inputsetp", "")
            Me.Value = JObject.ReadSTR("valor", "")
            Me._Title = JObject.ReadSTR("valor_txt", "")
            Me._PreviewIMGRound = JObject.ReadBool("valor_img_round")
            Me._PreviewIMG = JObject.ReadSTR("valor_img", "")
            Me._IncorrectValueStatus = JObject.ReadSTR("estado_valorincorrecto", "")
            Me._LockStatus = JObject.ReadSTR("estado_bloqueo", "")
            Me._server_Value = JObject.ReadSTR("valor", "")
            Me._server_Value_Text = JObject.ReadSTR("valor_txt", "")
            Me._RelationWithSectionId = JObject.ReadSTR("seccionrelacionadaid", "")
            Me._IsFlatIcon = JObject.ReadBool("valor_img_esicononegro")
            Me._IsGiant = JObject.ReadBool("modogigante")
            ' The limits arrive as strings and become nullable decimals through DEC_PN.
            Me._MaxValue = JObject.ReadSTR("num_valormax", "").DEC_PN
            Me._MinValue = JObject.ReadSTR("num_valormin", "").DEC_PN
            Me._IsAutogeneratedOnSave = JObject.ReadBool("autogeneraalguardar")
            Me._IconFieldURL = JObject.ReadSTR("iconocampourl", "")
            Me._BadgetsStyle = JObject.ReadDic_StrInt("badgetstyle")

            Dim xDesplegabxx = JObject.ReadProperty("desplegable")
            ' The dropdown is optional; an absent or empty 'desplegable' leaves DropDowList empty.
            If xDesplegabxx.IsNotNull AndAlso xDesplegabxx.GetArrayLength > 0 Then
                For Each item In xDesplegabxx.EnumerateArray
                    Me.DropDowList.Add(New DropDownItem(item))
                Next
            End If

            ' As in the full constructor, PreviewIMGRound is replaced after 'valor_img_round' was
            ' read, so that key's value does not survive.
            Me._PreviewIMGRound = Me.RelationWithSectionId.LikeM("eec5029a-440d-4505-8560-b88b3ff5917d", "dfd2c902-56e8-4200-90da-d429ff59dcee", "c6e071c7-776f-4300-aa55-c711fd1da916")
        End Sub

        ''' <summary>
        ''' Only drops the form link; Tab.Dispose calls this for each control.
        ''' </summary>
        Friend Sub Dispose()
            Me.ParentForm = Nothing
        End Sub


    End Class

    ''' <summary>
    ''' One dropdown choice: display text, stored value and an icon URL.
    ''' </summary>
    Public Class DropDownItem
        Public ReadOnly Property Icon As String
        Public ReadOnly Property Title As String
        Public ReadOnly Property Value As String
        Public Sub New(JObject As JsonElement)
            Me._Icon = JObject.ReadSTR("iconourl", "")
            Me._Title = JObject.ReadSTR("texto", "")
            Me._Value = JObject.ReadSTR("valor", "")
        End Sub
    End Class

    ''' <summary>
    ''' A button inside a Container; it holds no link to a form, so Container.Dispose only has to
    ''' clear the list.
    ''' </summary>
    Public Class ContainerButton
        Public ReadOnly Property Id As String
        Public ReadOnly Property Label As String
        Public ReadOnly Property NeedSaveToClick As Boolean
        Public Sub New(JObject As JsonElement)
            Me._Id = JObject.ReadSTR("id", "")
            Me._Label = JObject.ReadSTR("titulo", "")
            Me._NeedSaveToClick = JObject.ReadBool("requiereguardarparaclick")
        End Sub
    End Class

    ''' <summary>
    ''' A button placed on a tab, stored by Token in Tab.Buttons; VirtualFormDTO.GetButton searches
    ''' these by Token across list forms.
    ''' </summary>
    Public Class ControlButton


        Public ParentForm As FormDetail
        Public Sub Dispose()
            On Error Resume Next
            Me.ParentForm = Nothing
        End Sub
        Public ReadOnly Property NeedSaveToClick As Boolean
        Public ReadOnly Property Id As String
        Public ReadOnly Property FieldId As String
        Public ReadOnly Property Token As String
        Public ReadOnly Property Label As String
        Public ReadOnly Property Type As Integer
        Public ReadOnly Property X As Integer
        Public ReadOnly Property Y As Integer
        Public ReadOnly Property Height As Integer
        Public ReadOnly Property Width As Integer
        Public ReadOnly Property Tab As String
        Public ReadOnly Property Icon As String
        Public ReadOnly Property Information As String

        Public Sub New(JObject As JsonElement, form As FormDetail)
            Me.ParentForm = form
            Me._Id = JObject.ReadSTR("id", "")
            Me._Type = JObject.ReadINT("tipo", 0)
            Me._FieldId = JObject.ReadSTR("idcampo", "")
            Me._Token = JObject.ReadSTR("token", "")
            Me._Label = JObject.ReadSTR("etiqueta", "")
            Me._Icon = JObject.ReadSTR("icono", "")
            Me._X = JObject.ReadINT("x", 0)
            Me._Y = JObject.ReadINT("y", 0)
            Me._Height = JObject.ReadINT("alto", 0)
            Me._Width = JObject.ReadINT("ancho", 0)
            Me._Tab = JObject.ReadSTR("pestana", "")
            Me._Information = JObject.ReadSTR("informacion", "")
            Me._NeedSaveToClick = JObject.ReadBool("requiereguardarparaclick")
        End Sub

        Public Overrides Function ToString() As String
            Return $"Button [ID: {Me.Id}, Title: {Me.Label}]"
        End Function

    End Class
#End Region

#Region "Dialogs & Commands"
    ''' <summary>
    ''' A message to show with its option buttons, read from the form's 'mensajes' array; each
    ''' option pairs a caption with a command string.
    ''' </summary>
    Public Class FormDialog_MsgboxC
        Public Property ID As String
        Public Property Text As String
        Public Property Options As New List(Of BTNC)

        Public Class BTNC
            Public Property Text As String
            Public Property Command As String

            Public Sub New(JObject As JsonElement)
                Command = JObject.ReadSTR("cmd", "")
                Text = JObject.ReadSTR("texto", "")
            End Sub
        End Class

        Public Sub New(JObject As JsonElement)
            Me.ID = JObject.ReadSTR("id", "")
            Me.Text = JObject.ReadSTR("texto", "")


            ' Options come from the 'cmd' array; the parameterless constructor leaves Options as
            ' an empty list and ID and Text as Nothing.
            Dim xOpVals = JObject.ReadProperty("cmd")
            If xOpVals.IsNotNull AndAlso xOpVals.GetArrayLength > 0 Then
                For Each item In xOpVals.EnumerateArray
                    Me.Options.Add(New BTNC(item))
                Next
            End If

        End Sub

        Public Sub New()

        End Sub

    End Class

    ''' <summary>
    ''' Entry of the 'coladeagregado' array: a token, an adding flag, a section id, one string
    ''' dictionary from 'datoslistador' and one dictionary per element of 'datoslista', taken from
    ''' each element's 'datos'.
    ''' </summary>
    Public Class FromDialog_FromAddC

        Public Property Token As Guid
        Public Property IsAdding As Boolean
        Public Property SectionId As String

        Public Property DataPrimary As New Dictionary(Of String, String)
        Public Property DataList As New List(Of Dictionary(Of String, String))

        Public Sub New(JObject As JsonElement)
            Me.Token = JObject.ReadSTR("token", "").ToGUID
            Me.IsAdding = JObject.ReadBool("agregando")
            Me.SectionId = JObject.ReadSTR("seccionid", "")
            Me.DataPrimary = JObject.ReadDic_StrStr("datoslistador")
            Dim xDatosLista = JObject.ReadProperty("datoslista")
            If xDatosLista.IsNotNull AndAlso xDatosLista.GetArrayLength > 0 Then
                For Each item In xDatosLista.EnumerateArray
                    Me.DataList.Add(item.ReadDic_StrStr("datos"))
                Next
            End If
        End Sub

    End Class
    ''' <summary>
    ''' Entry of the 'abririnformes' array: id and token turned into Guid values by ToGUID, a
    ''' dynamic-document flag, and the 'respuestas' dictionary as Variables.
    ''' </summary>
    Public Class FromDialog_ReportOpenC

        Public Property Token As Guid
        Public Property ID As Guid
        Public Property Variables As New Dictionary(Of String, String)
        Public Property IsDynamicDocument As Boolean

        Public Sub New(JObject As JsonElement)
            Me.ID = JObject.ReadSTR("id", "").ToGUID
            Me.Token = JObject.ReadSTR("token", "").ToGUID
            Me.IsDynamicDocument = JObject.ReadBool("esdocdinamico")
            Me.Variables = JObject.ReadDic_StrStr("respuestas")
        End Sub

    End Class

    ''' <summary>
    ''' Entry of the 'abrirregistros' array. Unlike FormDetail, it builds Section without an
    ''' IsNotNull check, so BelvevanSectionDTO receives whatever ReadProperty gives for a missing
    ''' 'seccion'.
    ''' </summary>
    Public Class FromDialog_FromOpenC

        Public Property ID As String
        Public Property Section As BelvevanSectionDTO
        Public Sub New(JObject As JsonElement)
            Me.ID = JObject.ReadSTR("id", "")
            Me.Section = New BelvevanSectionDTO(JObject.ReadProperty("seccion"))
        End Sub

    End Class
#End Region
    ''' <summary>
    ''' Collects valueC rows from MainForm first and then from each list form in dictionary order;
    ''' throws if MainForm or ListForms is Nothing, as after Dispose.
    ''' </summary>
    Public Function GetAllValuesSync() As List(Of valueC)
        Dim dicx As New List(Of valueC)
        MainForm.CopyToDic(dicx)
        For Each item In Me.ListForms
            item.Value.CopyToDic(dicx)
        Next
        Return dicx
    End Function
    ''' <summary>
    ''' Copy constructor used by WithUpdatedForm. It copies the ListForms dictionary while sharing
    ''' the FormDetail instances, sets neither Aviso, TimeZone nor DataFlowParent, and leaves
    ''' DataFlowChilds as the empty initial list.
    ''' </summary>
    Public Sub New(fechaautodestruccion As String, fechaapertura As String, cuentasolicitudes As String, token As String, title As String, icon As String, mainForm As FormDetail, listForms As Dictionary(Of String, FormDetail))

        Me.fechaautodestruccion = fechaautodestruccion
        Me.fechaapertura = fechaapertura
        Me.cuentasolicitudes = cuentasolicitudes
        Me.Token = token
        Me.Title = title
        Me.Icon = icon
        Me.MainForm = mainForm
        Me.ListForms = New Dictionary(Of String, FormDetail)(listForms)
    End Sub
    ''' <summary>
    ''' Builds the whole model from JSON. The TimeZone parameter hides the property of the same
    ''' name, so it reaches each FormDetail while Me.TimeZone stays unset.
    ''' </summary>
    Public Sub New(JObject As JsonElement, TimeZone As String)
        Me.Token = JObject.ReadSTR("token", "")
        Me.Title = JObject.ReadSTR("titulo", "")
        Me.Icon = JObject.ReadSTR("icono", "")
        Me.fechaautodestruccion = JObject.ReadSTR("fechaautodestruccion", "")
        Me.fechaapertura = JObject.ReadSTR("fechaapertura", "")
        Me.cuentasolicitudes = JObject.ReadSTR("cuentasolicitudes", "")


        Dim xDestinadorOrigen = JObject.ReadProperty("destinadororigen")
        Dim xDestinadorDestino = JObject.ReadProperty("destinadoresdestino")
        ' The data-flow parent and children are both optional; without them DataFlowParent stays
        ' Nothing and DataFlowChilds stays empty.
        If xDestinadorOrigen.IsNotNull Then DataFlowParent = New DataFlowParentDTO(xDestinadorOrigen)
        If xDestinadorDestino.IsNotNull AndAlso xDestinadorDestino.GetArrayLength > 0 Then
            For Each item In xDestinadorDestino.EnumerateArray
                DataFlowChilds.Add(New DataFlowChildDTO(item))
            Next
        End If

        ' 'formularios' is walked twice: first every list form is built and stored by Token, then
        ' the first non-list form becomes MainForm. The order matters because the main form's
        ' ListItem rows look up list forms in ListForms. A repeated list-form Token throws
        ' ArgumentException; with no non-list form MainForm stays Nothing, and any later non-list
        ' forms are ignored.
        Dim Formulariosx = JObject.ReadProperty("formularios")
        For Each item In Formulariosx.EnumerateArray
            If item.ReadBool("eslista") Then
                Dim listForm As New FormDetail(item, TimeZone, Me)
                Me.ListForms.Add(listForm.Token, listForm)
            End If
        Next
        For Each item In Formulariosx.EnumerateArray
            If Not item.ReadBool("eslista") Then Me.MainForm = New FormDetail(item, TimeZone, Me) : Exit For
        Next
    End Sub
    ''' <summary>
    ''' Searches MainForm and then the list forms, tab by tab, returning the first control with the
    ''' given Token or Nothing. MainForm must be set, since its Tabs are read first.
    ''' </summary>
    Public Function FindValueByToken(token As String) As Control
        For Each item In {Me.MainForm}.Concat(Me.ListForms.Values())
            For Each eTab In item.Tabs
                For Each ctrl In eTab.Controls
                    If ctrl.Token = token Then Return ctrl
                Next
            Next
        Next
        Return Nothing
    End Function


    ''' <summary>
    ''' Looks only at list forms, not MainForm, and returns the first ControlButton whose Token
    ''' matches, or Nothing.
    ''' </summary>
    Public Function GetButton(Token As String) As ControlButton
        For Each Item In Me.ListForms.Values
            For Each Item2 In Item.Tabs
                For Each Item3 In Item2.Buttons
                    If Item3.Value.Token = Token Then
                        Return Item3.Value
                    End If
                Next
            Next
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' True as soon as any difference is found: the set of list-form keys, each list form's
    ''' Token-to-server_Value map, the main form's map, or the data-flow children compared by
    ''' position on Status, ExternalAmount and RelationCountCount. Example: both hold list form 'A',
    ''' but one control's loaded value is '5' here and '6' there, so it returns True at that
    ''' control. Edits made with WithValue leave server_Value alone and are not seen.
    ''' </summary>
    Public Function CompareEsDiferente(otro As VirtualFormDTO) As Boolean

        ' Equal counts plus every key of Me being found in otro below means both hold the same
        ' list-form keys.
        If otro.ListForms.Count <> Me.ListForms.Count Then
            Return True
        End If

        For Each item In Me.ListForms
            Dim xOtroForm = otro.ListForms.GetM(item.Key)
            If xOtroForm.IsNull Then Return True
            Dim diccMain = xOtroForm.ToDiccTionary
            Dim diccOld = item.Value.ToDiccTionary

            ' Same count and every key of one found in the other means the same key set; values
            ' are then compared with VB string rules, where Nothing equals an empty string.
            If diccMain.Count <> diccOld.Count Then Return True

            For Each item2 In diccMain
                If Not diccOld.ContainsKey(item2.Key) Then Return True
                If diccOld(item2.Key) <> item2.Value Then
                    Return True
                End If
            Next
        Next


        Dim diccMainF = Me.MainForm.ToDiccTionary
        Dim diccOldF = otro.MainForm.ToDiccTionary

        If diccMainF.Count <> diccOldF.Count Then Return True

        For Each item2 In diccMainF
            If Not diccOldF.ContainsKey(item2.Key) Then Return True
            If diccOldF(item2.Key) <> item2.Value Then
                Return True
            End If
        Next

        ' Children are paired by index, so the same children in another order count as different.
        ' A copy from WithUpdatedForm has no children, so comparing it with a JSON-built object
        ' that has some returns True here.
        If Me.DataFlowChilds.Count <> otro.DataFlowChilds.Count Then Return True
        For i As Integer = 0 To Me.DataFlowChilds.Count - 1
            If Me.DataFlowChilds(i).Status <> otro.DataFlowChilds(i).Status Then Return True
            If Me.DataFlowChilds(i).ExternalAmount <> otro.DataFlowChilds(i).ExternalAmount Then Return True
            If Me.DataFlowChilds(i).RelationCountCount <> otro.DataFlowChilds(i).RelationCountCount Then Return True
        Next

        Return False
    End Function


    'public
    Public Function HashContent() As Integer
        Dim hashes As New List(Of Integer)

        'estructura
        hashes.Add(Me.ListForms.Count)
        For Each item In Me.ListForms.Values
            hashes.Add(item.RowID.GetHashCode)
            For Each page In item.Tabs
                For Each ctrl In page.Controls
                    hashes.Add(ctrl.Title.GetHashCode)
                    hashes.Add(ctrl.PreviewIMG.GetHashCode)
                    hashes.Add(ctrl.Value_Bool.GetHashCode)
                Next
            Next
        Next
        For Each page In Me.MainForm.Tabs
            For Each ctrl In page.Controls
                hashes.Add(ctrl.Title.GetHashCode)
                hashes.Add(ctrl.PreviewIMG.GetHashCode)
                hashes.Add(ctrl.Value_Bool.GetHashCode)
            Next
        Next

        If Me.DataFlowChilds.IsNotEmpty Then
            For Each item In DataFlowChilds
                hashes.Add(item.Status.GetHashCode())
                hashes.Add(item.RelationCountCount.GetHashCode())
                hashes.Add(item.ExternalAmount.GetHashCode())
            Next
        End If


        Return String.Join(",", hashes).GetHashCode()
    End Function
    ''' <summary>
    ''' True if MainForm's or any list form's RowID fails IsGUID, or any control carries the
    ''' IsModified flag read from 'modificado'. It checks those loaded flags, not differences
    ''' between Value and server_Value, so edits made through WithValue do not make it true.
    ''' </summary>
    Public Function HasChanged() As Boolean
        If Not Me.MainForm.RowID.IsGUID Then Return True
        For Each item In Me.ListForms.Values
            If Not item.RowID.IsGUID Then Return True
            For Each page In item.Tabs
                For Each ctrl In page.Controls
                    If ctrl.IsModified = True Then Return True
                Next
            Next
        Next
        For Each page In Me.MainForm.Tabs
            For Each ctrl In page.Controls
                If ctrl.IsModified = True Then Return True
            Next
        Next
        Return False
    End Function


    ''' <summary>
    ''' Copies ListForms and adds MainForm through the collection initializer, which calls Add; this
    ''' throws ArgumentException when MainForm shares a Token with a list form, and
    ''' NullReferenceException when MainForm is Nothing.
    ''' </summary>
    Public Function GetAllFormsByToken() As Dictionary(Of String, FormDetail)
        Return New Dictionary(Of String, FormDetail)(ListForms) From {{MainForm.Token, MainForm}}
    End Function



    ''' <summary>
    ''' Returns the form that owns a tab with the given TabToken, checking MainForm first and then
    ''' the list forms, or Nothing if none does. MainForm must be set, while a null ListForms is
    ''' tolerated.
    ''' </summary>
    Public Function GetFormByTabToken(tabToken As String) As FormDetail

        If Me.MainForm.Tabs.Exists(Function(e) e.TabToken = tabToken) Then Return Me.MainForm

        If Me.ListForms IsNot Nothing Then
            For Each form In Me.ListForms.Values
                If form.Tabs.Exists(Function(e) e.TabToken = tabToken) Then Return form
            Next
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns a new VirtualFormDTO in which updatedForm replaces whichever form has the same
    ''' Token, main or list; with no match the copy holds the same forms. The copy constructor
    ''' leaves Aviso, TimeZone and the data-flow objects unset, so CopyMetadataFrom on the result is
    ''' needed to keep the first two.
    ''' </summary>
    Public Function WithUpdatedForm(updatedForm As FormDetail) As VirtualFormDTO
        Dim newListForms As New Dictionary(Of String, FormDetail)(Me.ListForms)
        Dim newMainForm As FormDetail = Me.MainForm
        If Not IsNothing(newMainForm) Then
            If newMainForm.Token = updatedForm.Token Then newMainForm = updatedForm
        End If
        If newListForms.ContainsKey(updatedForm.Token) Then newListForms(updatedForm.Token) = updatedForm
        Return New VirtualFormDTO(Me.fechaautodestruccion, Me.fechaapertura, Me.cuentasolicitudes, Me.Token, Me.Title, Me.Icon, newMainForm, newListForms)
    End Function

End Class
