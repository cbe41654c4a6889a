Imports System.IO
Imports System.Text.Encoding

Imports System.Text.Json

Public Class BelvevanConfigClient
    Public Property endPoint As String
    Public Property publicKey As String
    Public Property secretKey As String
    Public Property defaultUserId As String
    Public Property s3_1 As String
    Public Property s3_2 As String
    Public Property s3_3 As String

    Public Sub New(jsonfilePath As String)
        Dim conf = JsonSerializer.Deserialize(Of BelvevanConfigClient)(File.ReadAllText(jsonfilePath, UTF8))
        Me.endPoint = conf.endPoint
        Me.publicKey = conf.publicKey
        Me.secretKey = conf.secretKey
        Me.defaultUserId = conf.defaultUserId
        Me.s3_1 = conf.s3_1
        Me.s3_2 = conf.s3_2
        Me.s3_3 = conf.s3_3
        Me.endPoint = endPoint.Replace("/api/", "/v2/")
    End Sub

    Public Sub New(dicparam As Dictionary(Of String, String))

        If IsNothing(dicparam) Then dicparam = New Dictionary(Of String, String)
        Me.endPoint = dicparam.GetM("endPoint", "")
        Me.publicKey = dicparam.GetM("publicKey", "")
        Me.secretKey = dicparam.GetM("secretKey", "")
        Me.defaultUserId = dicparam.GetM("defaultUserId", "")
        Me.s3_1 = dicparam.GetM("s3_1", "")
        Me.s3_2 = dicparam.GetM("s3_2", "")
        Me.s3_3 = dicparam.GetM("s3_3", "")
        Me.endPoint = endPoint.Replace("/api/", "/v2/")
    End Sub

    Public Sub New()

    End Sub

End Class
