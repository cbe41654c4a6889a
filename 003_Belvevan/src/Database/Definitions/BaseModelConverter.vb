' Abstract base for models that load from and save to string-keyed dictionaries; Build only
' forwards to FromDic, and the metadata properties return Nothing unless overridden.
Namespace Database.Definitions
  Public MustInherit Class BaseModelConverter

    Public MustOverride Sub FromDic(ByVal dic As Dictionary(Of String, String))
    Public MustOverride Function ToDic() As Dictionary(Of String, String)
    Public Overridable ReadOnly Property LastModifiedFieldDatetimeUTC As String
    Public Overridable ReadOnly Property Table As String
    Public Overridable ReadOnly Property Fields As String()

    Public Sub Build(ByVal dic As Dictionary(Of String, String))
      Me.FromDic(dic)
    End Sub
  End Class
End Namespace
