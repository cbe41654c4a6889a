' Holds the connection settings for the API and three S3 values, loaded either from a UTF-8 JSON
' file or from a string dictionary. Both loading constructors rewrite "/api/" in the endpoint to
' "/v2/". The parameterless constructor leaves every value Nothing.
Imports System.IO
Imports System.Text
Imports System.Text.Json

''' <summary>
''' Parámetros que usa la clase BelvevanService global
''' </summary>
Public Class BelvevanServiceIniParams
    Public Property APIEndPoint As String
    Public Property APIPublicKey As String
    Public APISecretKey As String
    Public Property APIDefaultUserId As String
    Public S3_1 As String
    Public S3_2 As String
    Public S3_3 As String

    Public Sub New(jsonfilePath As String)
        ' The file is read and deserialized all at once. The endPoint value must be present,
        ' because Replace below is called on it.
        Dim Config = JsonSerializer.Deserialize(Of BelvevanConfigClient)(File.ReadAllText(jsonfilePath, Encoding.UTF8))

        Me.APIEndPoint = Config.endPoint
        Me.APIPublicKey = Config.publicKey
        Me.APISecretKey = Config.secretKey
        Me.APIDefaultUserId = Config.defaultUserId
        Me.S3_1 = Config.s3_1
        Me.S3_2 = Config.s3_2
        Me.S3_3 = Config.s3_3
        ' Replaces every occurrence, e.g. "x/api/y" becomes "x/v2/y".
        Me.APIEndPoint = Me.APIEndPoint.Replace("/api/", "/v2/")

    End Sub


    Public Sub New(dicparam As Dictionary(Of String, String))
        ' A Nothing dictionary is handled as an empty one, and each key is read with "" passed as
        ' the second argument of GetM.
        If dicparam Is Nothing Then dicparam = New Dictionary(Of String, String)
        APIEndPoint = dicparam.GetM("endPoint", "")
        APIPublicKey = dicparam.GetM("publicKey", "")
        APISecretKey = dicparam.GetM("secretKey", "")
        APIDefaultUserId = dicparam.GetM("defaultUserId", "")
        S3_1 = dicparam.GetM("s3_1", "")
        S3_2 = dicparam.GetM("s3_2", "")
        S3_3 = dicparam.GetM("s3_3", "")
        APIEndPoint = APIEndPoint.Replace("/api/", "/v2/")
    End Sub

    Public Sub New()

    End Sub
End Class
