''' <summary>
''' Builds JSON text step by step as a list of string fragments, which ToJson joins with no
''' separator. The typed Add overloads quote and escape the key, render the value, and pass both to
''' mAdd_Key_Value. That method uses the Proximocomillaizquierda flag to decide whether to put a
''' comma first, then sets the flag. Braces and brackets are never written by the pairs, so the
''' caller adds them through Add(String), which updates the flag. For example Add("{"), Add("a",
''' "x"), Add("b", "y"), Add("}") yields {"a": "x","b": "y"}.
''' </summary>
Public Class JsonStringBuilderC

    ''' <summary>
    ''' Holds the output fragments in order. A pair fragment may carry its own leading comma, so
    ''' joining the fragments with nothing between them gives the finished JSON.
    ''' </summary>
    Dim Lista As List(Of String)

    ''' <summary>
    ''' Si el siguiente elemento añadido necesita comillas izquierdas busco si los hay:
    ''' Un { va tras un , o tras otro {
    ''' Un [ va tras un , o tras otro {
    ''' Una clave necesita comillas si (no es innecesario): tras un [, tras un , tras una { o tras un key_value anterior
    ''' si el último elemento es key_value, buscamos si hay coma, si la hay, necesita comillas, sino es que se cerró el objeto primer nivel con una } y no necesita comillas
    ''' </summary>
    Private Proximocomillaizquierda As Boolean = False

    ''' <summary>
    ''' True si no hay elementos en la lista
    ''' </summary>
    Public Function IsEmpty() As Boolean
        ' Counts fragments, not pairs, so a builder holding only "{" is not empty.
        Return Lista.Count = 0
    End Function

    ''' <summary>
    ''' Devuelve el JSON
    ''' </summary>
    Shadows Function ToJson() As String
        Return String.Join("", Lista)
    End Function

    Public Sub Clear()
        Lista.Clear()
        ' The flag is reset too, so the first pair written after Clear gets no leading comma.
        Proximocomillaizquierda = False
    End Sub

    Private Sub mAdd_Key_Value(ByVal keysegura As String, ByVal valorseguro As String)
        ' The flag is True after a pair or a closing brace, so the comma separates this pair from
        ' the member before it. Setting the flag afterwards makes every following pair
        ' comma-prefixed.
        If Proximocomillaizquierda Then
            Lista.Add("," & keysegura & ": " & valorseguro)
        Else
            Lista.Add(keysegura & ": " & valorseguro)
        End If

        Proximocomillaizquierda = True
    End Sub


#Region "AddJson"
    ''' <summary>
    ''' Añade un par clave-valor cuyo valor ya es JSON. Pone coma izquierda si ya había elementos anteriormente.
    ''' </summary>
    Public Sub Add_Key_ValueJSON(ByVal KeySinComillasNiEscapa As String, ByVal ValorJSON As String)
        ' Only the key is escaped and quoted. ValorJSON is inserted verbatim, so it must already
        ' be valid JSON.
        mAdd_Key_Value(System.Web.HttpUtility.JavaScriptStringEncode(KeySinComillasNiEscapa, True), ValorJSON)
    End Sub

#End Region

#Region "Add valores"
    Public Sub Add(ByVal KeySinComillasNiEscapa As String, ByVal ValueSinComillasNiEscapa As String)
        ' Key and value both go through JavaScriptStringEncode with quotes, so a value a"b is
        ' written as "a\"b".
        mAdd_Key_Value(System.Web.HttpUtility.JavaScriptStringEncode(KeySinComillasNiEscapa, True), System.Web.HttpUtility.JavaScriptStringEncode(ValueSinComillasNiEscapa, True))
    End Sub

    Public Sub Add(ByVal KeySinComillasNiEscapa As String, ByVal ValueSinComillasNiEscapa As Guid)
        mAdd_Key_Value(System.Web.HttpUtility.JavaScriptStringEncode(KeySinComillasNiEscapa, True), System.Web.HttpUtility.JavaScriptStringEncode(ValueSinComillasNiEscapa.STR(), True))
    End Sub

    Public Sub Add(ByVal KeySinComillasNiEscapa As String, ByVal ValueSinComillasNiEscapa As Integer)
        mAdd_Key_Value(System.Web.HttpUtility.JavaScriptStringEncode(KeySinComillasNiEscapa, True), ValueSinComillasNiEscapa.ToJSON)
    End Sub

    Public Sub Add(ByVal KeySinComillasNiEscapa As String, ByVal ValueSinComillasNiEscapa As Decimal)
        mAdd_Key_Value(System.Web.HttpUtility.JavaScriptStringEncode(KeySinComillasNiEscapa, True), ValueSinComillasNiEscapa.ToJSON)
    End Sub

    Public Sub Add(ByVal KeySinComillasNiEscapa As String, ByVal ValueSinComillasNiEscapa As Boolean)
        mAdd_Key_Value(System.Web.HttpUtility.JavaScriptStringEncode(KeySinComillasNiEscapa, True), ValueSinComillasNiEscapa.ToJSON)
    End Sub

#End Region

#Region "Add Arrays"
    Public Sub Add(ByVal KeySinComillasNiEscapa As String, ByVal ValueSinComillasNiEscapa As List(Of String))
        mAdd_Key_Value(System.Web.HttpUtility.JavaScriptStringEncode(KeySinComillasNiEscapa, True), ValueSinComillasNiEscapa.ToJSON_PN)
    End Sub

    Public Sub Add(ByVal KeySinComillasNiEscapa As String, ByVal ValueSinComillasNiEscapa As String())
        mAdd_Key_Value(System.Web.HttpUtility.JavaScriptStringEncode(KeySinComillasNiEscapa, True), ValueSinComillasNiEscapa.ToJSON_PN)
    End Sub

    Public Sub Add(ByVal KeySinComillasNiEscapa As String, ByVal ValueSinComillasNiEscapa As Integer())
        mAdd_Key_Value(System.Web.HttpUtility.JavaScriptStringEncode(KeySinComillasNiEscapa, True), ValueSinComillasNiEscapa.ToJSON_PN)
    End Sub

    Public Sub Add(ByVal KeySinComillasNiEscapa As String, ByVal ValueSinComillasNiEscapa As Decimal())
        mAdd_Key_Value(System.Web.HttpUtility.JavaScriptStringEncode(KeySinComillasNiEscapa, True), ValueSinComillasNiEscapa.ToJSON_PN)
    End Sub

    Public Sub Add(ByVal KeySinComillasNiEscapa As String, ByVal ValueSinComillasNiEscapa As List(Of Integer))
        mAdd_Key_Value(System.Web.HttpUtility.JavaScriptStringEncode(KeySinComillasNiEscapa, True), ValueSinComillasNiEscapa.ToJSON_PN)
    End Sub

    Public Sub Add(ByVal KeySinComillasNiEscapa As String, ByVal ValueSinComillasNiEscapa As List(Of Decimal))
        mAdd_Key_Value(System.Web.HttpUtility.JavaScriptStringEncode(KeySinComillasNiEscapa, True), ValueSinComillasNiEscapa.ToJSON_PN)
    End Sub

    Public Sub Add(ByVal KeySinComillasNiEscapa As String, ByVal ValueSinComillasNiEscapa As List(Of Boolean))
        mAdd_Key_Value(System.Web.HttpUtility.JavaScriptStringEncode(KeySinComillasNiEscapa, True), ValueSinComillasNiEscapa.ToJSON_PN)
    End Sub

#End Region

#Region "Add JSON IMPORTADO"
    Public Sub Add(ByVal KeySinComillasNiEscapa As String, ByVal ValueSinComillasNiEscapa As JsonStringBuilderC)
        ' A Nothing builder becomes the null literal. Otherwise the nested builder's text is
        ' copied as it stands, so it must already contain its own braces.
        mAdd_Key_Value(System.Web.HttpUtility.JavaScriptStringEncode(KeySinComillasNiEscapa, True), If(ValueSinComillasNiEscapa Is Nothing, "null", ValueSinComillasNiEscapa.ToJson))
    End Sub

    Public Sub Add(ByVal KeySinComillasNiEscapa As String, ByVal ValueSinComillasNiEscapa As List(Of JsonStringBuilderC))
        mAdd_Key_Value(System.Web.HttpUtility.JavaScriptStringEncode(KeySinComillasNiEscapa, True), ValueSinComillasNiEscapa.ToJSON_PN)
    End Sub

    Public Sub Add(ByVal KeySinComillasNiEscapa As String, ByVal ValueSinComillasNiEscapa As List(Of IToJsonSerializable))
        Dim valores As New List(Of JsonStringBuilderC)
        ' A Nothing list leaves valores empty instead of failing. Each element contributes the
        ' builder returned by its ToJSON.
        If ValueSinComillasNiEscapa IsNot Nothing Then
            For Each obj As IToJsonSerializable In ValueSinComillasNiEscapa
                valores.Add(obj.ToJSON)
            Next
        End If
        mAdd_Key_Value(System.Web.HttpUtility.JavaScriptStringEncode(KeySinComillasNiEscapa, True), valores.ToJSON_PN)
    End Sub

    Public Sub Add(ByVal KeySinComillasNiEscapa As String, ByVal ValueSinComillasNiEscapa As IEnumerable(Of IToJsonSerializable))
        Dim valores As New List(Of JsonStringBuilderC)
        If ValueSinComillasNiEscapa IsNot Nothing Then
            For Each obj As IToJsonSerializable In ValueSinComillasNiEscapa
                valores.Add(obj.ToJSON)
            Next
        End If
        mAdd_Key_Value(System.Web.HttpUtility.JavaScriptStringEncode(KeySinComillasNiEscapa, True), valores.ToJSON_PN)
    End Sub

    Public Sub Add(ByVal KeySinComillasNiEscapa As String, ByVal ValueSinComillasNiEscapa As IToJsonSerializable)
        If ValueSinComillasNiEscapa IsNot Nothing Then
            ' The element's ToJSON returns a builder whose text is embedded raw. A Nothing element
            ' produces the null literal instead.
            mAdd_Key_Value(System.Web.HttpUtility.JavaScriptStringEncode(KeySinComillasNiEscapa, True), ValueSinComillasNiEscapa.ToJSON.ToJson)
        Else
            mAdd_Key_Value(System.Web.HttpUtility.JavaScriptStringEncode(KeySinComillasNiEscapa, True), "null")
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Añade directamente como texto. Usar para añadir corcheteras con coma, llaves con coma o corchets sin coma
    ''' </summary>
    ''' <param name="ValorDirecto"></param>
    Public Sub Add(ByVal ValorDirecto As String)
        ' The text is stored before the flag is updated, because RecalcularProximoComillaIZquierda
        ' inspects the last stored entry.
        Lista.Add(ValorDirecto)

        ' An exact "}" closes a member, so the next pair needs a comma. An exact "{" or ","
        ' already opens a slot, so the next pair must not get one. Any other text, such as "[" or
        ' "],", is judged by its trimmed content.
        If ValorDirecto = "}" Then
            Proximocomillaizquierda = True
        ElseIf ValorDirecto = "{" Then
            Proximocomillaizquierda = False
        ElseIf ValorDirecto = "," Then
            Proximocomillaizquierda = False
        Else
            RecalcularProximoComillaIZquierda()
        End If
    End Sub

    Private Sub RecalcularProximoComillaIZquierda()
        ' With nothing stored there is no earlier member to separate, so no comma is needed.
        If Lista.Count = 0 Then
            Proximocomillaizquierda = False
            Return
        End If

        Dim ultimaentrada As String = Lista(Lista.Count - 1).Trim
        Dim ultimocaracter As String = If(ultimaentrada.Length > 0, ultimaentrada(ultimaentrada.Length - 1).ToString, "")
        ' An entry that is only whitespace is removed from the output, and the check repeats on
        ' the new last entry. This continues until a non-blank entry is found or the list is
        ' empty.
        If ultimaentrada = "" Then
            Lista.RemoveAt(Lista.Count - 1)
            RecalcularProximoComillaIZquierda()
        ElseIf ultimocaracter.LikeM("{", ",", "[") Then
            Proximocomillaizquierda = False
        ElseIf ultimocaracter.LikeM("]", "}") Then
            Proximocomillaizquierda = True
        ElseIf ultimaentrada.StartsWith("""") AndAlso ultimaentrada.Contains(":") Then
            Proximocomillaizquierda = True
        End If
    End Sub

#Region ":-)"

    Public Sub New()
        ' Reserves room for 20 fragments; the other constructor lets the caller size the list for
        ' larger documents.
        Lista = New List(Of String)(20)
    End Sub

    Public Sub New(ByVal capacidadBase As Integer)
        Lista = New List(Of String)(capacidadBase)
    End Sub

#End Region

End Class
