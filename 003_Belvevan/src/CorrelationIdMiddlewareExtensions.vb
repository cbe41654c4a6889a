' Lets a pipeline register CorrelationIdMiddleware by calling UseCorrelationId on its
' IApplicationBuilder.
Imports System
Imports Microsoft.AspNetCore.Builder

Public Module CorrelationIdMiddlewareExtensions
	<System.Runtime.CompilerServices.Extension()>
	Public Function UseCorrelationId(app As IApplicationBuilder) As IApplicationBuilder
		Return app.UseMiddleware(Of CorrelationIdMiddleware)()
	End Function
End Module
