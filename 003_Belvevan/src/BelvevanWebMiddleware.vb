' ASP.NET Core middleware that lets a request through only while a shared client connection is
' usable. If the connector reports it is disconnected or has no default session, the pipeline
' stops with a 503 maintenance page. Otherwise the per-user web session is updated and the request
' goes on to the next component. The next delegate is stored once at construction, while the
' session and connector arrive as InvokeAsync parameters, which ASP.NET Core resolves from the
' request's services on each call.
Imports Microsoft.AspNetCore.Http

Public Class BelvevanWebMiddleware
    ''' <summary>
    ''' Set once in the constructor and shared by every request this instance handles.
    ''' </summary>
    Private ReadOnly _next As RequestDelegate

    Public Sub New(xnext As RequestDelegate)
        _next = xnext
    End Sub

    ''' <summary>
    ''' Taking the services as parameters here, not in the constructor, lets per-request services be
    ''' injected even though the middleware instance lives for the whole app.
    ''' </summary>
    Public Async Function InvokeAsync(httpContext As HttpContext,
                            session As BelvevanUserWebSession,
                            _conector As BelvevanClientC) As Task

        ' OrElse short-circuits, so DefaultSession is only read when the connector says it is
        ' connected; a request passes only if both checks succeed.
        If Not _conector.IsConnected OrElse _conector.DefaultSession Is Nothing Then
            ' The doubled quotes are VB escapes for literal quotes in the HTML. The page's script
            ' counts down from 30 and reloads at zero, so the browser sends the request through
            ' this check again.
            Dim html = "<!DOCTYPE html>
<html>
  <head>
    <meta charset=""UTF-8"">
    <title>Fuera de servicio por mantenimiento....</title>
    <style>
      @import url('https://fonts.googleapis.com/css2?family=Roboto:wght@300;400;600&display=swap');

      h1, h2 {
        font-weight: 200 !important;
      }
      body { 
        background-color: #111111; 
        text-align: center; 
        padding: 150px;
        font-family: 'Poppins', sans-serif;
        font-size: 20px;
        color: #fff;
      }
      h1 { 
        font-size: 30px;
        font-family: 'Roboto';
      }
      h2 { 
        font-size: 20px;
        font-weight: 600;
        font-family: 'Roboto';
        color: lime;
      }
      img, svg {
        border-radius: 100px;
        margin-left: 0px;
        animation: spin 4s linear infinite;
      }
      svg {
        fill: white !important;
      }
      @keyframes spin { 
        100% { transform: rotate(360deg); } 
      }
    </style>
  </head>
  <body>
    <img style=""width:100px;height:100px; fill: white !important; filter: invert(1)"" src=""data:image/svg+xml;base64,CjxzdmcgaGVpZ2h0PSI1MTIiIHZpZXdCb3g9IjAgMCAzMiAzMiIgd2lkdGg9IjUxMiIgeG1sbnM9Imh0dHA6Ly93d3cudzMub3JnLzIwMDAvc3ZnIj48ZyBpZD0iTGF5ZXJfMiIgZGF0YS1uYW1lPSJMYXllciAyIj48cGF0aCBkPSJtMjkuMjEgMTEuODRhMy45MiAzLjkyIDAgMCAxIC0zLjA5LTUuMyAxLjg0IDEuODQgMCAwIDAgLS41NS0yLjA3IDE0Ljc1IDE0Ljc1IDAgMCAwIC00LjQtMi41NSAxLjg1IDEuODUgMCAwIDAgLTIuMDkuNTggMy45MSAzLjkxIDAgMCAxIC02LjE2IDAgMS44NSAxLjg1IDAgMCAwIC0yLjA5LS41OCAxNC44MiAxNC44MiAwIDAgMCAtNC4xIDIuMyAxLjg2IDEuODYgMCAwIDAgLS41OCAyLjEzIDMuOSAzLjkgMCAwIDEgLTMuMjUgNS4zNiAxLjg1IDEuODUgMCAwIDAgLTEuNjIgMS40OSAxNC4xNCAxNC4xNCAwIDAgMCAtLjI4IDIuOCAxNC4zMiAxNC4zMiAwIDAgMCAuMTkgMi4zNSAxLjg1IDEuODUgMCAwIDAgMS42MyAxLjU1IDMuOSAzLjkgMCAwIDEgMy4xOCA1LjUxIDEuODIgMS44MiAwIDAgMCAuNTEgMi4xOCAxNC44NiAxNC44NiAwIDAgMCA0LjM2IDIuNTEgMiAyIDAgMCAwIC42My4xMSAxLjg0IDEuODQgMCAwIDAgMS41LS43OCAzLjg3IDMuODcgMCAwIDEgMy4yLTEuNjggMy45MiAzLjkyIDAgMCAxIDMuMTQgMS41OCAxLjg0IDEuODQgMCAwIDAgMi4xNi42MSAxNSAxNSAwIDAgMCA0LTIuMzkgMS44NSAxLjg1IDAgMCAwIC41NC0yLjExIDMuOSAzLjkgMCAwIDEgMy4xMy01LjM5IDEuODUgMS44NSAwIDAgMCAxLjU3LTEuNTIgMTQuNSAxNC41IDAgMCAwIC4yNi0yLjUzIDE0LjM1IDE0LjM1IDAgMCAwIC0uMjUtMi42NyAxLjgzIDEuODMgMCAwIDAgLTEuNTQtMS40OXptLTguMjEgNC4xNmE1IDUgMCAxIDEgLTUtNSA1IDUgMCAwIDEgNSA1eiIvPjwvZz48L3N2Zz4="">
    <h1>Estamos en mantenimiento</h1>
    <h2>✅ Estamos trabajando para mejorar tu experiencia.</h2>
    <span><b>Vuelve pronto</b>, ¡Te esperamos!</span>
    
    <!-- Cuenta atrás -->
    <p id=""countdown"" style=""margin-top: 20px; font-size: 24px;""></p>
    <script>
      let seconds = 30;
      const countdownElement = document.getElementById('countdown');
      countdownElement.innerText = ""Reintentando en "" + seconds + "" segundos..."";

      const countdownInterval = setInterval(function() {
        seconds--;
        countdownElement.innerText = ""Reintentando en "" + seconds + "" segundos..."";
        if (seconds <= 0) {
          clearInterval(countdownInterval);
          location.reload();
        }
      }, 1000);
    </script>
  </body>
</html>
"
            ' The status must be set before WriteAsync, because writing the body sends the
            ' headers.
            httpContext.Response.StatusCode = StatusCodes.Status503ServiceUnavailable
            Await httpContext.Response.WriteAsync(html)
            ' Returning without calling _next ends the pipeline, so no later middleware or
            ' endpoint runs.
            Return
        End If

        ' The update is awaited before _next, so downstream handlers see the session after the
        ' update has finished.
        Await session.UpdateSessionAsync(True)
        Await _next(httpContext)

    End Function
End Class
