''' <summary>
''' Base for a row record: subclasses supply ToDic and LoadData for their own fields. SetDataToBase
''' fills the shared Base__ properties from the main row's "id", "nombre", "__previa", "eliminado"
''' and "plantillapid" values, and assigns the RowData's annotation lists by reference. Base__Delete
''' is true only when "eliminado" is exactly "1". ToWriteOperationCompatibleDic takes ToDic's output
''' and drops nine keys (timestamps, deletion flag, list relation, user and location), so the write
''' operation never carries them. A key that is already absent is simply skipped. ToWriteOperation
''' wraps that dictionary with the row's id string, and ToString returns the label.
''' </summary>
Public MustInherit Class BelvevanRowBase
	Implements IBelvevanRow

	Public WriteOperationResult As WriteOperationResult
	Public AnnotationsComments As List(Of BelvevanAnnotationDTO)
	Public AnnotationsFiles As List(Of BelvevanAnnotationDTO)


	Public AnnotationsPublicGallery As List(Of BelvevanAnnotationDTO)
	Public AnnotationsPublicGalleryFilesIds As List(Of String)


	Public ___TokenImport As WriteOperationResult

	Public __Saving As Boolean
	Public __SuccessNotices As List(Of String)
	Public __ErrorNotices As List(Of String)

	Public MustOverride Function ToDic() As Dictionary(Of String, String)
	Public MustOverride Sub LoadData(_Datos As Dictionary(Of String, String))

	Public Function ToWriteOperationCompatibleDic() As Dictionary(Of String, String)
		Dim dic = ToDic()
		dic.Remove("fecha")
		dic.Remove("fechaia")
		dic.Remove("fecham")
		dic.Remove("modificado")
		dic.Remove("fechasyn")
		dic.Remove("eliminado")
		dic.Remove("idrelacionlistador")

		dic.Remove("usuarioid")
		dic.Remove("ubicacionid")
		Return dic
	End Function

	Public Function ToWriteOperation() As WriteOperation
		Return New WriteOperation(Base__ID.STR, ToWriteOperationCompatibleDic())
	End Function

#Region "BASE PARA LOS DATOS HUMANOS QUE POSTERIORMENTE SE UTILIZAN PARA MOSTRAR EN PANTALLA"
	Public Overrides Function ToString() As String
		Return Base__Label
	End Function


	Public Property Base__ID As Guid Implements IBelvevanRow.Id
	Public Property Base__Label As String Implements IBelvevanRow.Label

	Public Property Base__ImageId As Guid

	Public Property Base__Delete As Boolean

	Public Property Base__SectionId As Guid Implements IBelvevanRow.SectionID


	Public Sub SetDataToBase(obj As RowData)

		Base__ID = obj.MainRow.GetM("id").ToGUID
		Base__Label = obj.MainRow.GetM("nombre")
		Base__ImageId = obj.MainRow.GetM("__previa").ToGUID
		Base__Delete = obj.MainRow.GetM("eliminado") = "1"
		Base__SectionId = obj.MainRow.GetM("plantillapid").ToGUID

		AnnotationsComments = obj.AnnotationsComments
		AnnotationsFiles = obj.AnnotationsFiles
		AnnotationsPublicGallery = obj.AnnotationsPublicGallery
		AnnotationsPublicGalleryFilesIds = obj.AnnotationsFilesIdInPublicGallery
	End Sub
#End Region
End Class
