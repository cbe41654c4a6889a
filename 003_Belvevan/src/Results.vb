' Result objects built from API data. The file URL result keeps one URL per image size and can
' tell from an expire query parameter whether a private link has lapsed. The form results copy
' keys from a JSON element with empty defaults, and the update result collects change and
' difference records.
Imports System.Text.Json

Public Class FileSignURLResult


    Public ReadOnly Property Expirado As Boolean
        Get
            ' A public link never expires; a private one is judged from url_original only.
            If Publica Then Return False
            Return URLExpirada(url_original)
        End Get
    End Property

    Private Function URLExpirada(url As String) As Boolean
        Dim uri As New UriBuilder(url)
        Dim expireParam = Web.HttpUtility.ParseQueryString(uri.Query)("expire")
        ' A missing expire parameter means the link does not lapse, while a value that is not a
        ' whole number counts as expired.
        If String.IsNullOrEmpty(expireParam) Then Return False

        Dim expireTimestamp As Long
        If Not Long.TryParse(expireParam, expireTimestamp) Then Return True

        ' The value is read as Unix seconds in UTC: expire=0 gives the Unix epoch, long past, so
        ' the link is expired, while a value later than the current time is not.
        Dim expireDate = New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc).AddSeconds(expireTimestamp)
        Return expireDate < DateTime.UtcNow
    End Function


    Public Sub New(file As BelvevanFileDTO)
        url_original = file.url_original
        url_1080 = file.url_1080
        url_720 = file.url_720
        url_300 = file.url_300
        url_100 = file.url_100
        url_32 = file.url_32
    End Sub

    ''' <summary>
    ''' Uses the same URL for every size, so with Publica left False, Expirado depends on that one
    ''' URL.
    ''' </summary>
    Public Sub New(url As String)
        url_original = url
        url_100 = url
        url_300 = url
        url_32 = url
        url_720 = url
        url_1080 = url

    End Sub

    ''' <summary>
    ''' Each size folder is the file id plus a suffix: _01 for 300, _02 for 100, _03 for 32, _04 for
    ''' 720, _05 for 1080 and none for the original. fileName is inserted as given, without
    ''' escaping.
    ''' </summary>
    Public Sub New(kwlic As String, publicFileID As Guid, fileName As String)
        url_original = $"https://storage.files.example/{kwlic}/{publicFileID.ToString}/{fileName}"
        url_100 = $"https://storage.files.example/{kwlic}/{publicFileID.ToString}_02/{fileName}"
        url_300 = $"https://storage.files.example/{kwlic}/{publicFileID.ToString}_01/{fileName}"
        url_32 = $"https://storage.files.example/{kwlic}/{publicFileID.ToString}_03/{fileName}"
        url_720 = $"https://storage.files.example/{kwlic}/{publicFileID.ToString}_04/{fileName}"
        url_1080 = $"https://storage.files.example/{kwlic}/{publicFileID.ToString}_05/{fileName}"
    End Sub

    Public url_original As String
    Public url_1080 As String
    Public url_720 As String
    Public url_300 As String
    Public url_100 As String
    Public url_32 As String
    Public Publica As Boolean

End Class

Public Class FormAutoCumpleteDataFlowResult
    Public Property Title As String
    Public Property OriginId As String
    Public Property ErrorResult As String
    Public Sub New(data As JsonElement)
        Title = data.ReadSTR("legible", "")
        OriginId = data.ReadSTR("registroid", "")
        ErrorResult = data.ReadSTR("error", "")
    End Sub
End Class
Public Class FormSaveResult
    Public Property SectionID As String
    Public Property RowID As String
    Public Sub New(JObject As JsonElement)
        SectionID = JObject.ReadSTR("seccionid", "")
        RowID = JObject.ReadSTR("datoid", "")
    End Sub
End Class

Public Class UpdateWindowsResult

    Public Property Changes As New List(Of ChangeDetail)
    Public Property DebugMessages As New List(Of String)
    Public Property AllDifferences As List(Of extensions.DifferenceDetail) = New List(Of extensions.DifferenceDetail)
    Public Property NewForm As VirtualFormDTO

    Public Class ChangeDetail
        Public Property ObjectName As String
        Public Property OldValue As String
        Public Property NewValue As String

        Public Overrides Function ToString() As String
            ' For example, ObjectName Title, OldValue A and NewValue B give "Title: A -> B".
            Return $"{ObjectName}: {OldValue} -> {NewValue}"
        End Function
    End Class

End Class
