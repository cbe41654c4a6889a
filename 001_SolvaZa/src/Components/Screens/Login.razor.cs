/*
 * Renders a sign-in form. Its two inputs are bound to private fields, and the main button passes
 * those values to Flow.LoginAsync. Every render reads shared state from Flow. Flow.Verificando
 * disables the inputs and buttons and swaps the button label for a spinner. Flow.LoginError, when
 * set, shows the message from the previous attempt. Flow.Licenses decides whether a Cancel button
 * back to the licences screen appears. The only local check is that both fields hold text; the
 * outcome of an attempt comes back through Flow's state, not through a return value.
 */
using System.Threading.Tasks;
using Belvevan;
using SolvaZa.Services;
using Microsoft.AspNetCore.Components;
using Microsoft.AspNetCore.Components.Rendering;
using Microsoft.AspNetCore.Components.Web;

namespace SolvaZa.Components.Screens
{
    public class Login : FlowComponent
    {
        /// <summary>
        /// Both fields start as empty strings, so the IsNotEmpty checks and the bound inputs begin
        /// from the same blank state.
        /// </summary>
        private string _usuario = "";
        private string _clave = "";
        /// <summary>
        /// Only switches the password input between masked and plain text. It starts false on each
        /// new instance, so the password is hidden again whenever the component is created.
        /// </summary>
        private bool _verClave;

        /// <summary>
        /// Enables the Entrar button. It is true only while no check is running and both fields
        /// hold text. For example, user "a" with an empty password gives false, and the button
        /// stays disabled.
        /// </summary>
        private bool PuedeEntrar => !Flow.Verificando
            && extensions.IsNotEmpty(_usuario)
            && extensions.IsNotEmpty(_clave);

        /// <summary>
        /// Returns Flow's task so the click EventCallback awaits it and re-renders this component
        /// when it finishes. Any error text then appears through Flow.LoginError.
        /// </summary>
        private Task Entrar() => Flow.LoginAsync(_usuario, _clave);

        /// <summary>
        /// Sequence numbers are fixed per call site, including those inside the conditional blocks.
        /// A skipped block therefore leaves the numbers of the other frames unchanged, and the diff
        /// can match them between renders.
        /// </summary>
        protected override void BuildRenderTree(RenderTreeBuilder builder)
        {
            builder.AddMarkupContent(0, "<div class=\"cab\"><span class=\"ico\"><span class=\"material-symbols-rounded i34\">account_circle</span></span>\r\n    <div><h1>Inicia sesión</h1>\r\n        <p>Solo hace falta la primera vez: después este equipo ya recuerda la licencia.</p></div></div>\r\n\r\n");

            builder.OpenElement(1, "div");
            builder.AddAttribute(2, "class", "contenido");
            builder.OpenElement(3, "div");
            builder.AddAttribute(4, "class", "col");

            // Error del último intento
            if (extensions.IsNotEmpty(Flow.LoginError))
            {
                // Rendered only while Flow.LoginError holds text.
                builder.OpenElement(5, "div");
                builder.AddAttribute(6, "class", "aviso err");
                builder.AddMarkupContent(7, "<span class=\"ico material-symbols-rounded i20\">error</span>\r\n                ");
                builder.OpenElement(8, "div");
                builder.AddAttribute(9, "class", "cuerpo");
                builder.OpenElement(10, "p");
                builder.AddContent(11, Flow.LoginError);
                builder.CloseElement();
                builder.CloseElement();
                builder.CloseElement();
            }

            builder.OpenElement(12, "div");
            builder.AddAttribute(13, "class", "panel");

            // Usuario
            builder.OpenElement(14, "div");
            // Adds "lleno" while the field has text. When the field is empty the class value is
            // "campo " with a trailing space.
            builder.AddAttribute(15, "class", "campo " + (extensions.IsNotEmpty(_usuario) ? "lleno" : ""));
            builder.AddMarkupContent(16, "<label>Usuario</label>\r\n                ");
            builder.OpenElement(17, "div");
            builder.AddAttribute(18, "class", "val");
            builder.OpenElement(19, "input");
            builder.AddAttribute(20, "placeholder", "tu@empresa.com");
            // Disabled during verification so the username cannot change while an attempt is in
            // flight.
            builder.AddAttribute(21, "disabled", Flow.Verificando);
            builder.AddAttribute(22, "value", BindConverter.FormatValue(_usuario));
            // Binds on oninput, so _usuario updates on every keystroke. The re-render that follows
            // recomputes PuedeEntrar, so the button enables as soon as both fields have text.
            builder.AddAttribute(23, "oninput", EventCallback.Factory.CreateBinder(this, valor => _usuario = valor, _usuario));
            // Marks value as the attribute this oninput handler updates, so the renderer keeps the
            // DOM value and _usuario in step.
            builder.SetUpdatesAttributeName("value");
            builder.CloseElement();
            builder.CloseElement();
            builder.CloseElement();

            builder.AddMarkupContent(24, "\r\n\r\n            ");

            // Contraseña
            builder.OpenElement(25, "div");
            builder.AddAttribute(26, "class", "campo " + (extensions.IsNotEmpty(_clave) ? "lleno" : ""));
            builder.AddMarkupContent(27, "<label>Contraseña</label>\r\n                ");
            builder.OpenElement(28, "div");
            builder.AddAttribute(29, "class", "val");
            builder.OpenElement(30, "input");
            // Switching type is the only effect of the eye toggle; the bound _clave value is the
            // same either way.
            builder.AddAttribute(31, "type", _verClave ? "text" : "password");
            builder.AddAttribute(32, "disabled", Flow.Verificando);
            builder.AddAttribute(33, "value", BindConverter.FormatValue(_clave));
            builder.AddAttribute(34, "oninput", EventCallback.Factory.CreateBinder(this, valor => _clave = valor, _clave));
            builder.SetUpdatesAttributeName("value");
            builder.CloseElement();
            builder.AddMarkupContent(35, "\r\n                    ");
            builder.OpenElement(36, "button");
            builder.AddAttribute(37, "class", "boti");
            // An explicit type of button keeps the toggle from acting as a default submit button.
            builder.AddAttribute(38, "type", "button");
            builder.AddAttribute(39, "title", "Ver la contraseña");
            // Flips visibility and triggers a re-render. The icon then shows visibility_off while
            // the password is readable.
            builder.AddAttribute(40, "onclick", EventCallback.Factory.Create<MouseEventArgs>(this, () => { _verClave = !_verClave; }));
            builder.OpenElement(41, "span");
            builder.AddAttribute(42, "class", "material-symbols-rounded i16");
            builder.AddContent(43, _verClave ? "visibility_off" : "visibility");
            builder.CloseElement();
            builder.CloseElement();
            builder.CloseElement();
            builder.CloseElement();

            builder.AddMarkupContent(44, "\r\n\r\n            ");

            // Botones
            builder.OpenElement(45, "div");
            builder.AddAttribute(46, "class", "botones");
            builder.OpenElement(47, "button");
            builder.AddAttribute(48, "class", "bot pri gde ancho");
            // Disabled whenever PuedeEntrar is false, which includes the whole time
            // Flow.Verificando is true.
            builder.AddAttribute(49, "disabled", !PuedeEntrar);
            builder.AddAttribute(50, "onclick", EventCallback.Factory.Create<MouseEventArgs>(this, Entrar));
            if (Flow.Verificando)
            {
                builder.AddMarkupContent(51, "<span class=\"rueda\"></span>\r\n                        ");
                builder.AddMarkupContent(52, "<span>Verificando...</span>");
            }
            else
            {
                builder.AddMarkupContent(53, "<span>Entrar</span>");
            }
            builder.CloseElement();

            // Shown only when Flow.Licenses is non-empty. It navigates to ScreenE.Licenses without
            // touching the typed values.
            if (extensions.IsNotEmpty(Flow.Licenses))
            {
                builder.OpenElement(54, "button");
                builder.AddAttribute(55, "class", "bot sec gde");
                builder.AddAttribute(56, "disabled", Flow.Verificando);
                builder.AddAttribute(57, "onclick", EventCallback.Factory.Create<MouseEventArgs>(this, () => { Flow.Go(ScreenE.Licenses); }));
                builder.AddContent(58, "Cancelar");
                builder.CloseElement();
            }

            // Closes, in order, the buttons row, the panel, the column and the outer content div
            // opened above.
            builder.CloseElement();
            builder.CloseElement();
            builder.CloseElement();
            builder.CloseElement();
        }
    }
}
