' Tags each request with a correlation id, read from the request header or newly generated. It
' echoes the id on the response and adds it to Serilog events logged by the rest of the pipeline.
Imports System
Imports System.Threading.Tasks
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http
Imports Serilog.Context


Public Class CorrelationIdMiddleware
	Public Const HeaderName As String = "X-Correlation-Id"
	Public Const PropertyName As String = "correlation_id"

	Private ReadOnly _next As RequestDelegate

	Public Sub New(ByVal next_ As RequestDelegate)
		_next = next_
	End Sub

	Public Async Function InvokeAsync(ByVal context As HttpContext) As Task
		Dim correlationId = context.Request.Headers(HeaderName).ToString()
		If String.IsNullOrWhiteSpace(correlationId) Then
			' Keeps the first 16 of the Guid's 32 hex digits.
			correlationId = Guid.NewGuid().ToString("N").Substring(0, 16)
		End If

		context.Response.Headers(HeaderName) = correlationId

		Using LogContext.PushProperty(PropertyName, correlationId)
			Await _next(context)
		End Using
	End Function
End Class
