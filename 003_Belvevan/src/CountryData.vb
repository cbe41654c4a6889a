''' <summary>
''' Holds a country's English name, Spanish name and ISO2 code, and lists both names in AllNames,
''' English first.
''' </summary>
Public Class CountryData
    Public ReadOnly AllNames As New List(Of String)
    Public ReadOnly ENName, ESName, ISO2 As String
    Public Sub New(eNName As String, eSName As String, iSO2 As String)

        Me.ENName = eNName
        Me.ESName = eSName
        Me.ISO2 = iSO2
        Me.AllNames.Add(eNName)
        Me.AllNames.Add(eSName)

    End Sub
End Class
